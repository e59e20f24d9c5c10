' Turns customer adjustment documents into scheduled e-invoice emails and then sends the emails
' that are due. DoSyncData reads the active tasks and each task's documents. For every document it
' builds one schedule master row, one detail row and a set of report-query rows with
' DoGenerate_AcEInvoiceEmailScheduleDReportQuery, and DoSaveToDatabase writes them in one
' transaction. After generation it closes its connection and passes control to a sender.
' DoSendScheduledEInvoiceEmail builds and mails each pending schedule on its own.
' DoSendScheduledEInvoiceEmail_Consolidated builds every report into one run folder first, then
' mails zip files. Both senders write the outcome back to the schedule detail rows.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports Newtonsoft.Json
Imports System.Data.SqlClient

Imports DevExpress.XtraSpreadsheet.Model
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.Office
Imports System.Threading

Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Columns
Imports System.Text.RegularExpressions
Imports System.IO.Compression
Imports DevExpress.XtraRichEdit
Imports ComponentPro.Collections.Generic
Imports DevExpress.Office.History
Imports CsvHelper.Configuration
Imports DevExpress.Data.Browsing
Imports System.Text
Imports CsvHelper
Imports ValbeRo.EldeNix.DynaMod

''' <summary>
''' Shares run state with the rest of the task: AcCompanyID, AcEInvoiceProjectMID, myDBConnection,
''' CustomScript, SyncTriggerMethod, SyncErrorLog, SyncStatus and the progress controls pbarMaster
''' and lblProgress. It reads these and updates the log, status and progress ones as it works.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT
    Inherits SmartEInvoiceTaskBase


    ''' <summary>
    ''' DoSyncData replaces and opens this connection, and its task and document queries run on it.
    ''' DoSyncData closes it before either sender starts. Both senders still hand this same object
    ''' to each SmartEInvoiceEmailScheduleManager they build from a pending row, while their own SQL
    ''' uses a separate connection they open themselves.
    ''' </summary>
    Dim FmyConnection As New SqlConnection
    ''' <summary>
    ''' Name of the one-row parameter table, and also the DataSourceName of the first report-query
    ''' row. The senders skip a source only when its name equals the literal "ReportParams", so this
    ''' value has to stay identical to that literal.
    ''' </summary>
    Dim FTableReportParams As String = "ReportParams"
    ''' <summary>
    ''' Name of the table that RegisterReportDataSource fills with one row per report data source.
    ''' DoGenerate_AcEInvoiceEmailScheduleDReportQuery reads it back to create the report-query
    ''' models.
    ''' </summary>
    Dim FTableReportDataSource As String = "ReportDataSource"
    ''' <summary>
    ''' Used as the key for custom stored procedure names and custom data sources, and as the last
    ''' folder segment of the attachment output path. Changing it moves the attachments and changes
    ''' which custom configuration applies.
    ''' </summary>
    Dim FReportObjectID As String = "ims72000AcCusAdjustmentM"
    ''' <summary>
    ''' Written as CreateBy and EditBy on every generated schedule row, and as EmailProcessBy
    ''' whenever a sender records a SUCCESS or FAILED outcome.
    ''' </summary>
    Dim FProcessBy As String = "PROCESS MANAGER"
    ''' <summary>
    ''' The same value filters the task list, each task's document list and the pending-schedule
    ''' list. Changing it therefore changes which rows this task sees at every stage.
    ''' </summary>
    Dim FDocumentType As String = "Customer Adjustment"

    ''' <summary>
    ''' Passes the trigger method to the base implementation. Later status updates compare
    ''' SyncTriggerMethod with Auto and record AUTO or MANUAL.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Identifies this task type. Its ToString form is sent to the task, task-document and
    ''' pending-schedule procedures, which ties the rows this task creates back to it.
    ''' </summary>
    Public Sub New()
        AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT
    End Sub

    ''' <summary>
    ''' Inserts one schedule master row, its detail rows and its report-query rows. It returns True
    ''' only after the commit has run. On any exception it returns False and puts only the exception
    ''' message in paramError. The by-reference arguments are read but never reassigned. The master
    ''' table always gets exactly one row; an empty detail or report-query list just inserts nothing
    ''' for that table.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM,
                                      ByRef paramMyAcEInvoiceEmailScheduleD As List(Of Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD),
                                      ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery),
                                      ByRef paramError As String) As Boolean

        ' The result starts as False, so any path that leaves before the final assignment reports
        ' failure.
        DoSaveToDatabase = False

        Try

            Dim strSQL_M As String
            Dim strSQL_D As String
            Dim strSQL_DS As String
            Dim sqlAdapter_M As SqlDataAdapter
            Dim sqlAdapter_D As SqlDataAdapter
            Dim sqlAdapter_DS As SqlDataAdapter
            Dim sqlDataTable_M As DataTable
            Dim sqlDataTable_D As DataTable
            Dim sqlDataTable_DS As DataTable
            Dim sqlDataRow_M As DataRow
            Dim sqlDataRow_D As DataRow
            Dim sqlDataRow_DS As DataRow

            ' 1 = 2 never matches, so each Fill loads only the column schema. The column-name
            ' assignments below therefore throw if a model field names a column the table lacks,
            ' and that error reaches the caller through paramError.
            strSQL_M = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
            strSQL_D = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
            strSQL_DS = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"
            ' The connection is opened here and all three inserts share one transaction. The Using
            ' block disposes it on every path, which rolls back anything not committed.
            Using sqlConn As SqlConnection = New SqlConnection(myDBConnection.DBConnectionString)
                sqlConn.Open()
                Dim sqlTrans As SqlTransaction = sqlConn.BeginTransaction()
                sqlAdapter_M = New SqlDataAdapter(strSQL_M, sqlConn)
                ' A command on a connection with a pending local transaction must carry that
                ' transaction, or SqlClient refuses to run it. The same applies to the two
                ' adapters below.
                sqlAdapter_M.SelectCommand.Transaction = sqlTrans
                ' The command builder derives the INSERT statement from the schema of this
                ' adapter's SELECT.
                Dim sqlCommand_M = New SqlCommandBuilder(sqlAdapter_M)
                sqlAdapter_D = New SqlDataAdapter(strSQL_D, sqlConn)
                sqlAdapter_D.SelectCommand.Transaction = sqlTrans
                Dim sqlCommand_D = New SqlCommandBuilder(sqlAdapter_D)
                sqlAdapter_DS = New SqlDataAdapter(strSQL_DS, sqlConn)
                sqlAdapter_DS.SelectCommand.Transaction = sqlTrans
                Dim sqlCommand_DS = New SqlCommandBuilder(sqlAdapter_DS)

                sqlDataTable_M = New DataTable("AcEInvoiceEmailScheduleM")
                sqlAdapter_M.Fill(sqlDataTable_M)
                sqlDataTable_D = New DataTable("AcEInvoiceEmailScheduleD")
                sqlAdapter_D.Fill(sqlDataTable_D)
                sqlDataTable_DS = New DataTable("AcEInvoiceEmailScheduleDReportQuery")
                sqlAdapter_DS.Fill(sqlDataTable_DS)

                ' The master row is filled field by field from the model. Key, company, email
                ' routing and audit columns are copied as given, so the caller must have set the
                ' GUID and the audit values first.
                sqlDataRow_M = sqlDataTable_M.NewRow

                sqlDataRow_M("AcEInvoiceEmailScheduleMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                sqlDataRow_M("AcEInvoiceEmailMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailMID
                sqlDataRow_M("AcEInvoiceTaskMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceTaskMID
                sqlDataRow_M("AcEInvoiceProjectMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceProjectMID
                sqlDataRow_M("AcLocationID") = paramMyAcEInvoiceEmailScheduleM.AcLocationID
                sqlDataRow_M("DocumentSource") = paramMyAcEInvoiceEmailScheduleM.DocumentSource
                sqlDataRow_M("DocumentType") = paramMyAcEInvoiceEmailScheduleM.DocumentType
                sqlDataRow_M("DocumentDate") = paramMyAcEInvoiceEmailScheduleM.DocumentDate
                sqlDataRow_M("DocumentCardID") = paramMyAcEInvoiceEmailScheduleM.DocumentCardID
                sqlDataRow_M("DocumentNumber") = paramMyAcEInvoiceEmailScheduleM.DocumentNumber
                sqlDataRow_M("ReferenceNumber") = paramMyAcEInvoiceEmailScheduleM.ReferenceNumber
                sqlDataRow_M("IsActive") = paramMyAcEInvoiceEmailScheduleM.IsActive

                sqlDataRow_M("AcCompanyID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyID
                sqlDataRow_M("AcCompanyEmailSettingID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailSettingID
                sqlDataRow_M("AcCompanyEmailMessageID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailMessageID
                sqlDataRow_M("Email_TO") = paramMyAcEInvoiceEmailScheduleM.Email_TO
                sqlDataRow_M("Email_CC") = paramMyAcEInvoiceEmailScheduleM.Email_CC
                sqlDataRow_M("Email_BCC") = paramMyAcEInvoiceEmailScheduleM.Email_BCC
                sqlDataRow_M("AcObjectID") = paramMyAcEInvoiceEmailScheduleM.AcObjectID
                sqlDataRow_M("AcReportFormatID") = paramMyAcEInvoiceEmailScheduleM.AcReportFormatID
                sqlDataRow_M("ScheduleDateFrom") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateFrom
                sqlDataRow_M("ScheduleDateTo") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateTo
                sqlDataRow_M("AcUserID") = paramMyAcEInvoiceEmailScheduleM.AcUserID

                sqlDataRow_M("CreateBy") = paramMyAcEInvoiceEmailScheduleM.CreateBy
                sqlDataRow_M("CreateDate") = paramMyAcEInvoiceEmailScheduleM.CreateDate
                sqlDataRow_M("EditBy") = paramMyAcEInvoiceEmailScheduleM.EditBy
                sqlDataRow_M("EditDate") = paramMyAcEInvoiceEmailScheduleM.EditDate
                sqlDataRow_M("Stamp") = paramMyAcEInvoiceEmailScheduleM.Stamp

                sqlDataTable_M.Rows.Add(sqlDataRow_M)

                ' DoSyncData passes a list holding a single item with ItemNo 1, but any number of
                ' detail rows would be inserted here.
                For Each objD In paramMyAcEInvoiceEmailScheduleD
                    sqlDataRow_D = sqlDataTable_D.NewRow

                    sqlDataRow_D("AcEInvoiceEmailScheduleDID") = objD.AcEInvoiceEmailScheduleDID
                    sqlDataRow_D("AcEInvoiceEmailScheduleMID") = objD.AcEInvoiceEmailScheduleMID
                    sqlDataRow_D("ItemNo") = objD.ItemNo
                    sqlDataRow_D("ItemDisplaySeq") = objD.ItemDisplaySeq
                    sqlDataRow_D("AcCompanyID") = objD.AcCompanyID
                    sqlDataRow_D("ScheduleDate") = objD.ScheduleDate
                    sqlDataRow_D("ScheduleDateTime") = objD.ScheduleDateTime
                    sqlDataRow_D("Report_AsAtDate") = objD.Report_AsAtDate
                    sqlDataRow_D("Report_DateFrom") = objD.Report_DateFrom
                    sqlDataRow_D("Report_DateTo") = objD.Report_DateTo
                    ' The attachment bytes, the process and send timestamps and the message file
                    ' are stored as DBNull whatever the model holds. A sender fills the timestamps
                    ' later, when it records the outcome.
                    sqlDataRow_D("FileAttachment") = DBNull.Value
                    sqlDataRow_D("FileNameAttachment") = objD.FileNameAttachment
                    sqlDataRow_D("FileIsPasswordProtected") = objD.FileIsPasswordProtected
                    sqlDataRow_D("FilePassword") = objD.FilePassword
                    sqlDataRow_D("EmailSubject") = objD.EmailSubject
                    sqlDataRow_D("EmailMessageBodyMode") = objD.EmailMessageBodyMode
                    sqlDataRow_D("EmailMessageBodyPlainText") = objD.EmailMessageBodyPlainText
                    sqlDataRow_D("EmailMessageBodyHTML") = objD.EmailMessageBodyHTML
                    sqlDataRow_D("EmailProcessStatus") = objD.EmailProcessStatus
                    sqlDataRow_D("EmailProcessBy") = objD.EmailProcessBy
                    sqlDataRow_D("EmailProcessMethod") = objD.EmailProcessMethod
                    sqlDataRow_D("EmailProcessDate") = DBNull.Value
                    sqlDataRow_D("EmailProcessDateTime") = DBNull.Value
                    sqlDataRow_D("EmailSendStartDate") = DBNull.Value
                    sqlDataRow_D("EmailSendEndDate") = DBNull.Value
                    sqlDataRow_D("EmailProcessLog") = objD.EmailProcessLog
                    sqlDataRow_D("EmailMessageFile") = DBNull.Value
                    sqlDataRow_D("EmailRetrySendCount") = objD.EmailRetrySendCount
                    sqlDataRow_D("AcEmailBatchID") = objD.AcEmailBatchID

                    sqlDataRow_D("CreateBy") = objD.CreateBy
                    sqlDataRow_D("CreateDate") = objD.CreateDate
                    sqlDataRow_D("EditBy") = objD.EditBy
                    sqlDataRow_D("EditDate") = objD.EditDate
                    sqlDataRow_D("Stamp") = objD.Stamp
                    sqlDataRow_D("EnableEmailSendWithEmptyData") = objD.EnableEmailSendWithEmptyData

                    sqlDataTable_D.Rows.Add(sqlDataRow_D)
                Next

                ' Holds the ReportParams row followed by one row per registered data source, in
                ' ItemDisplaySeq order.
                For Each objDS In paramMyAcEInvoiceEmailScheduleDReportQuery
                    sqlDataRow_DS = sqlDataTable_DS.NewRow

                    sqlDataRow_DS("AcEInvoiceEmailScheduleDReportQueryID") = objDS.AcEInvoiceEmailScheduleDReportQueryID
                    sqlDataRow_DS("AcEInvoiceEmailScheduleMID") = objDS.AcEInvoiceEmailScheduleMID
                    sqlDataRow_DS("ItemNo") = objDS.ItemNo
                    sqlDataRow_DS("ItemDisplaySeq") = objDS.ItemDisplaySeq
                    sqlDataRow_DS("DataSourceName") = objDS.DataSourceName
                    sqlDataRow_DS("DataSourceQuery") = objDS.DataSourceQuery
                    sqlDataRow_DS("DataSourceQueryPartialBinded") = objDS.DataSourceQueryPartialBinded
                    sqlDataRow_DS("DataSourceQueryRaw") = objDS.DataSourceQueryRaw
                    sqlDataRow_DS("DataSourceObject") = objDS.DataSourceObject

                    sqlDataRow_DS("AcCompanyID") = objDS.AcCompanyID
                    sqlDataRow_DS("CreateBy") = objDS.CreateBy
                    sqlDataRow_DS("CreateDate") = objDS.CreateDate
                    sqlDataRow_DS("EditBy") = objDS.EditBy
                    sqlDataRow_DS("EditDate") = objDS.EditDate
                    sqlDataRow_DS("Stamp") = objDS.Stamp

                    sqlDataTable_DS.Rows.Add(sqlDataRow_DS)
                Next

                ' Master, detail and report-query rows are written in that order by three separate
                ' Update calls inside one transaction. If the detail or report-query insert fails,
                ' nothing is committed and the caller receives the error text.
                sqlAdapter_M.InsertCommand = sqlCommand_M.GetInsertCommand()
                sqlAdapter_M.InsertCommand.Transaction = sqlTrans
                sqlAdapter_D.InsertCommand = sqlCommand_D.GetInsertCommand()
                sqlAdapter_D.InsertCommand.Transaction = sqlTrans
                sqlAdapter_DS.InsertCommand = sqlCommand_DS.GetInsertCommand()
                sqlAdapter_DS.InsertCommand.Transaction = sqlTrans
                ' The master row goes first, so the detail and report-query rows, which carry its
                ' AcEInvoiceEmailScheduleMID, are inserted after the row they refer to.
                sqlAdapter_M.Update(sqlDataTable_M)
                sqlAdapter_D.Update(sqlDataTable_D)
                sqlAdapter_DS.Update(sqlDataTable_DS)
                sqlTrans.Commit()
            End Using

            ' Reached only when the Using block completed, which means Commit has already run.
            DoSaveToDatabase = True

        Catch ex As Exception
            ' DoSyncData turns a False result into an exception that ends the whole generation
            ' loop. Earlier documents stay saved, because each call commits its own transaction.
            paramError = ex.Message
            DoSaveToDatabase = False
        End Try

    End Function

    ''' <summary>
    ''' Appends report-query models to the list. First comes a ReportParams entry that carries a
    ''' constant SELECT and the compressed, serialized report dataset. After it comes one entry per
    ''' data source: MasterData, DetailData, MatchDocumentData and GSTSummaryData, plus any custom
    ''' sources when the company enables them. Every entry takes the detail item's
    ''' AcEInvoiceEmailScheduleMID and ItemNo, so the pending-schedule data source query can find
    ''' them by those two keys.
    ''' </summary>
    Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery),
                                                           paramAcEInvoiceEmailScheduleD As Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD,
                                                           paramAcEInvoiceEmailScheduleM As Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM) As Boolean

        DoGenerate_AcEInvoiceEmailScheduleDReportQuery = False

        Dim MyData As DataSet = New DataSet("DSReport")
        ' The single parameter row carries an empty FilterString, the detail's report DateFrom and
        ' DateTo, and IsDuplicatedCopy "N".
        Dim MyTableParams As DataTable = New DataTable(FTableReportParams)
        With MyTableParams
            .Columns.Add("FilterString", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("IsDuplicatedCopy", GetType(String))
        End With
        Dim myRow As DataRow = MyTableParams.NewRow
        myRow.Item("FilterString") = String.Empty
        myRow.Item("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
        myRow.Item("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
        myRow.Item("IsDuplicatedCopy") = "N"
        MyTableParams.Rows.Add(myRow)

        ' Turns the parameter row into a one-row constant SELECT. With the four columns above it
        ' produces: SELECT CAST('' AS NVARCHAR(100)) AS FilterString, CAST('<DateFrom as
        ' yyyy-MM-dd>' AS DATETIME) AS DateFrom, the same form for DateTo, CAST('N' AS
        ' NVARCHAR(100)) AS IsDuplicatedCopy, FROM AcUtilDual.
        Dim sb As New StringBuilder
        Dim colCount As Integer = 1

        ' The table was just given four columns, so this branch runs on every call.
        If myRow.Table.Columns.Count > 0 Then
            sb.AppendLine("SELECT ")
            For Each col As DataColumn In myRow.Table.Columns
                If col.DataType Is GetType(DateTime) Then
                    ' Only the date part is written, so the value cast back to DATETIME is
                    ' midnight of that day. A DBNull date would make Convert.ToDateTime throw; the
                    ' caller sets both dates from the document date.
                    sb.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(myRow(col)).ToString("yyyy-MM-dd"))
                ElseIf col.DataType Is GetType(Integer) Then
                    sb.AppendFormat("CAST('{0}' AS INTEGER)", myRow(col).ToString)
                ElseIf col.DataType Is GetType(Decimal) Then
                    sb.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", myRow(col).ToString)
                ElseIf col.DataType Is GetType(String) Then
                    ' SQL Server silently truncates a string longer than 100 characters when it is
                    ' cast to NVARCHAR(100).
                    sb.AppendFormat("CAST('{0}' AS NVARCHAR(100))", myRow(col).ToString)
                Else
                    sb.AppendFormat("'{0}'", myRow(col).ToString)
                End If
                sb.Append(" AS ")
                sb.Append(col.ColumnName)
                ' colCount starts at 1, so with four columns a comma follows columns 1 to 3 and
                ' not the last one.
                If colCount < myRow.Table.Columns.Count Then
                    sb.Append(", ")
                End If
                sb.AppendLine("")
                colCount = colCount + 1
            Next

            sb.AppendLine("FROM AcUtilDual")
        End If

        ' RegisterReportDataSource adds the rows. The ItemNo, DataSourceName, DataSourceQuery,
        ' DataSourceQueryFullBind and DataSourceQueryRaw columns are read back by name further
        ' down, so renaming a column breaks that loop.
        Dim MyTableDataSource As New DataTable(FTableReportDataSource)
        With MyTableDataSource
            .Columns.Add("ItemNo", GetType(Integer))
            .Columns.Add("DataSourceName", GetType(String))
            .Columns.Add("DataSourceQuery", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("AsAtDate", GetType(DateTime))
            .Columns.Add("DataSourceQueryFullBind", GetType(String))
            .Columns.Add("DataSourceQueryRaw", GetType(String))
        End With

        ' Each data source name is paired with a default stored procedure name. The name
        ' "MasterData" matters later: a sender sets IsEnabledMasterData only when the source with
        ' exactly that name returns rows.
        Dim paramMasterDataSourceName As String = "MasterData"
        Dim paramMasterStoredProcScriptName As String = "pfims72000AcCusAdjustmentM"

        Dim ParamDetailDataSourceName As String = "DetailData"
        Dim ParamDetailStoredProcScriptName As String = "pfims72000AcCusAdjustmentD"

        Dim paramMatchDocDataSourceName As String = "MatchDocumentData"
        Dim ParamMatchDocStoredProcScriptName As String = "pfims72000AcCusAdjustmentAs"

        Dim paramGSTSummaryDataSourceName As String = "GSTSummaryData"
        Dim ParamGSTSummaryStoredProcScriptName As String = "pfims72000AcCusAdjustmentMGSTSummary"

        ' When the company enables custom queries, each default procedure name is passed to
        ' GetReportStoredProcName, keyed by FReportObjectID and the data source name, and the
        ' result replaces it. The same setting decides below whether custom data sources are
        ' added.
        Dim EnableReportCustomQuery As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(AcCompanyID, myDBConnection)
        If EnableReportCustomQuery = True Then
            ' VB names are case-insensitive, so ParamMasterStoredProcScriptName here is the same
            ' local as paramMasterStoredProcScriptName declared above.
            ParamMasterStoredProcScriptName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, paramMasterDataSourceName, paramMasterStoredProcScriptName, myDBConnection)
            ParamDetailStoredProcScriptName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, ParamDetailDataSourceName, ParamDetailStoredProcScriptName, myDBConnection)
            ParamMatchDocStoredProcScriptName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, paramMatchDocDataSourceName, ParamMatchDocStoredProcScriptName, myDBConnection)
            ParamGSTSummaryStoredProcScriptName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, paramGSTSummaryDataSourceName, ParamGSTSummaryStoredProcScriptName, myDBConnection)
        End If


        '---------------------
        '-- MAIN DATA QUERY --
        '-- Master Data
        '---------------------
        Dim cmdMaster As SymeTra = New SymeTra("AcCusAdjustmentMID BETWEEN @DocumentNo#s AND @DocumentNo#s")
        cmdMaster.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)
        Dim strMasterFilterCriteria As String = cmdMaster.GenerateScript(False)

        ' The four data source commands differ only in procedure name. Each passes the document
        ' filter with IsFiltered "Y", an empty CustomerFilter with CustomerIsFiltered "N", and the
        ' report date range.
        Dim cmdMain As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @DateFrom#d, @DateTo#d ", ParamMasterStoredProcScriptName))
        cmdMain.SetParameter("FilterCriteria", strMasterFilterCriteria, True)
        cmdMain.SetParameter("IsFiltered", "Y", True)
        cmdMain.SetParameter("CustomerFilter", String.Empty, True)
        cmdMain.SetParameter("CustomerIsFiltered", "N", True)
        ' Unlike the string parameters, the dates are set without the third argument and fill the
        ' #d placeholders, so they take their binding from the date placeholder form.
        cmdMain.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdMain.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)

        '---------------------
        '-- DETAIL DATA QUERY --
        '-- Detail Data
        '---------------------
        Dim cmdDetail As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @DateFrom#d, @DateTo#d ", ParamDetailStoredProcScriptName))
        cmdDetail.SetParameter("FilterCriteria", strMasterFilterCriteria, True)
        cmdDetail.SetParameter("IsFiltered", "Y", True)
        cmdDetail.SetParameter("CustomerFilter", String.Empty, True)
        cmdDetail.SetParameter("CustomerIsFiltered", "N", True)
        cmdDetail.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdDetail.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)

        '---------------------
        '-- MAIN DATA QUERY --
        '-- Match Document Data
        '---------------------
        Dim cmdAs As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @DateFrom#d, @DateTo#d ", ParamMatchDocStoredProcScriptName))
        cmdAs.SetParameter("FilterCriteria", strMasterFilterCriteria, True)
        cmdAs.SetParameter("IsFiltered", "Y", True)
        cmdAs.SetParameter("CustomerFilter", String.Empty, True)
        cmdAs.SetParameter("CustomerIsFiltered", "N", True)
        cmdAs.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdAs.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)

        '---------------------
        '-- MAIN DATA QUERY --
        '-- GST Summary Data
        '---------------------
        Dim cmdGSTSummary As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @DateFrom#d, @DateTo#d ", ParamGSTSummaryStoredProcScriptName))
        cmdGSTSummary.SetParameter("FilterCriteria", strMasterFilterCriteria, True)
        cmdGSTSummary.SetParameter("IsFiltered", "Y", True)
        cmdGSTSummary.SetParameter("CustomerFilter", String.Empty, True)
        cmdGSTSummary.SetParameter("CustomerIsFiltered", "N", True)
        cmdGSTSummary.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdGSTSummary.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)

        '---------------------
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(MyTableDataSource, 1, paramMasterDataSourceName, cmdMain.GenerateScriptWithoutDateBinding, cmdMain.GenerateScript(False), cmdMain.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)

        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(MyTableDataSource, 2, ParamDetailDataSourceName, cmdDetail.GenerateScriptWithoutDateBinding, cmdDetail.GenerateScript(False), cmdDetail.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(MyTableDataSource, 3, paramMatchDocDataSourceName, cmdAs.GenerateScriptWithoutDateBinding, cmdAs.GenerateScript(False), cmdAs.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)

        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(MyTableDataSource, 4, paramGSTSummaryDataSourceName, cmdGSTSummary.GenerateScriptWithoutDateBinding, cmdGSTSummary.GenerateScript(False), cmdGSTSummary.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)

        ' Custom sources run the configured procedure with the same six parameters and are
        ' registered under the ItemNo and DataSourceName from the configuration. That ItemNo is
        ' used as stored and is not compared with 1 to 4.
        If EnableReportCustomQuery = True Then
            Dim rptDS As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)
            ' A DBNull ItemNo makes Convert.ToInt32 throw. No handler here catches it, so it
            ' reaches the catch in DoSyncData and ends generation.
            For Each dr As DataRow In rptDS.Rows
                Dim intItemNo As Integer = Convert.ToInt32(dr("ItemNo"))
                Dim strCustomQueryName As String = dr("CustomQueryName").ToString
                Dim strDataSourceName As String = dr("DataSourceName").ToString

                Dim cmdCustomDataSource As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @DateFrom#d, @DateTo#d ", strCustomQueryName))
                cmdCustomDataSource.SetParameter("FilterCriteria", strMasterFilterCriteria, True)
                cmdCustomDataSource.SetParameter("IsFiltered", "Y", True)
                cmdCustomDataSource.SetParameter("CustomerFilter", String.Empty, True)
                cmdCustomDataSource.SetParameter("CustomerIsFiltered", "N", True)
                cmdCustomDataSource.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
                cmdCustomDataSource.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
                SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(MyTableDataSource, intItemNo, strDataSourceName, cmdCustomDataSource.GenerateScriptWithoutDateBinding, cmdCustomDataSource.GenerateScript(False), cmdCustomDataSource.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom, paramAcEInvoiceEmailScheduleD.Report_DateTo, paramAcEInvoiceEmailScheduleD.Report_DateTo)
            Next
        End If

        ' Both tables go into the "DSReport" DataSet. That DataSet is XML-serialized, UTF-8
        ' encoded and compressed, and stored only on the ReportParams entry.
        MyData.Tables.Add(MyTableParams)
        MyData.Tables.Add(MyTableDataSource)

        Dim SerializeReportDataset As New SerializeReportDataset
        SerializeReportDataset.DsReport = MyData

        '------------------
        '-- Create Parameter #1 dataset --
        '------------------
        Dim ItemDR As New Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
        ' The ReportParams entry takes display sequence 1. The loop below increments before
        ' assigning, so with the four standard sources they get 2, 3, 4 and 5, and the list grows
        ' by five entries.
        Dim itemDisplaySeq As Integer = 1

        With ItemDR
            .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
            .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
            .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
            .ItemDisplaySeq = itemDisplaySeq
            .DataSourceName = FTableReportParams
            .DataSourceQuery = sb.ToString
            ' The constant SELECT has no placeholders, so the same text is stored as the full,
            ' partially bound and raw query.
            .DataSourceQueryPartialBinded = sb.ToString
            .DataSourceQueryRaw = sb.ToString
            .DataSourceObject = SmartLib.Compress(System.Text.Encoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(SerializeReportDataset)))

            .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
            .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
            .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
            .Stamp = 0

            paramAcEInvoiceEmailScheduleDReportQueryList.Add(ItemDR)
        End With

        '------------------
        '-- Create another [Sequence+1] dataset --
        '------------------
        Dim AcEInvoiceEmailScheduleDReportQueryList_Tmp = New List(Of Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
        ' Produces one model per registered source, in table row order, each with a fresh GUID.
        For Each dr As DataRow In MyTableDataSource.Rows
            Dim intItemNo_ As Integer = Convert.ToInt32(dr("ItemNo"))
            Dim strDataSourceName As String = dr("DataSourceName").ToString
            Dim strDataSourceQuery As String = dr("DataSourceQuery").ToString
            Dim strDataSourceQueryFullBind As String = dr("DataSourceQueryFullBind").ToString
            Dim strDataSourceQueryRaw As String = dr("DataSourceQueryRaw").ToString
            itemDisplaySeq = itemDisplaySeq + 1

            Dim AcEInvoiceEmailScheduleDReportQuery_Tmp As New Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
            With AcEInvoiceEmailScheduleDReportQuery_Tmp
                .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
                .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
                .ItemDisplaySeq = itemDisplaySeq

                .DataSourceName = strDataSourceName
                ' The names swap between table and model. The model's DataSourceQuery takes the
                ' table's DataSourceQueryFullBind value, and DataSourceQueryPartialBinded takes
                ' the table's DataSourceQuery value. The senders execute the model's
                ' DataSourceQuery as plain SQL text.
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
            AcEInvoiceEmailScheduleDReportQueryList_Tmp.Add(AcEInvoiceEmailScheduleDReportQuery_Tmp)
        Next
        ' The data source entries are appended after the ReportParams entry, so list order matches
        ' ItemDisplaySeq.
        paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(AcEInvoiceEmailScheduleDReportQueryList_Tmp)
    End Function

    ''' <summary>
    ''' Sends each pending schedule separately, in nine logged steps: load its stored data sources,
    ''' company profile, user profile and report parameters; run each stored query; build the
    ''' report; send; record the outcome. All SQL runs on a connection opened here and closed in the
    ''' Finally block. A failure inside one schedule marks that detail row FAILED and moves on. A
    ''' failure outside that handler, such as loading the pending list, ends the run.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail() As Boolean
        Dim sourceEnable As Boolean = True
        Dim paramEnabledEmail = False

        '------------------
        '-- Get the list of SCHEDULED Email Schedule --
        '------------------
        Dim tblEmailScheduleList As DataTable = New DataTable
        Dim sqlConn As SqlConnection = New SqlConnection(myDBConnection.DBConnectionString)
        Try
            Dim strAcCompanyID As String = String.Empty
            Dim AcEInvoiceEmailScheduleMID As String = String.Empty
            Dim strSQLMessageReceiver = String.Empty
            Dim ReportTitle As String = String.Empty

            sqlConn.Open()
            ' The current time is passed as ScheduleDateTime, together with this task's document
            ' type, task ID, project and company.
            Dim strSQL = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"

            Using sqlAdapter = New SqlDataAdapter(strSQL, sqlConn)
                sqlAdapter.SelectCommand.CommandType = CommandType.Text
                ' Every adapter in both senders allows 600 seconds before timing out.
                sqlAdapter.SelectCommand.CommandTimeout = 600
                sqlAdapter.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
                sqlAdapter.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                sqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
                sqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                sqlAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                sqlAdapter.Fill(tblEmailScheduleList)
            End Using

            Dim intItemProcessedSuccessCount As Integer = 0
            Dim intItemProcessedNGCount = 0
            Dim intItemProcessedCount As Integer = 0
            Dim intItemToProcessTotalCount = tblEmailScheduleList.Rows.Count

            ' The bar's maximum is the number of pending schedules, and it advances once per
            ' schedule before that schedule's work starts.
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = intItemToProcessTotalCount

            For Each drScheduleList As DataRow In tblEmailScheduleList.Rows
                strAcCompanyID = drScheduleList("AcCompanyID").ToString

                AcEInvoiceEmailScheduleMID = drScheduleList("AcEInvoiceEmailScheduleMID").ToString
                Dim ScheduleDateTime As DateTime = Convert.ToDateTime(drScheduleList("ScheduleDateTime"))

                ReportTitle = drScheduleList("ReportTitle").ToString
                Dim DocumentNo As String = drScheduleList("DocumentNumber").ToString
                Dim DocumentType As String = drScheduleList("DocumentType").ToString
                ' Only the exact text "Y" enables sending with empty data. Any other value,
                ' including lowercase "y" or an empty value, gives False.
                Dim EnableEmailSendWithEmptyData As Boolean = IIf(drScheduleList("EnableEmailSendWithEmptyData").ToString = "Y", True, False)

                Dim IsEnabledMasterData As Boolean = False

                ' Captured before any work. It becomes EmailProcessDate (date only),
                ' EmailProcessDateTime and EmailSendStartDate. EmailSendEndDate is taken when the
                ' outcome is written.
                Dim EmailProcessDateTimeStart As DateTime = Now
                intItemProcessedCount = intItemProcessedCount + 1
                lblProgress.Text = String.Format("Sending scheduled email: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", AcEInvoiceEmailScheduleMID, ScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), ReportTitle, intItemProcessedCount.ToString, intItemToProcessTotalCount.ToString)
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets pending window messages run, so the label and bar repaint between
                ' schedules.
                Application.DoEvents()

                ' The manager is built from the pending row, and its EmailHeader supplies the
                ' schedule ID, ItemNo, company and user used by the queries below. It is created
                ' outside the per-schedule Try, so an exception here goes to the outer catch, ends
                ' the remaining schedules and records no outcome for this one.
                Dim myEInvoiceEmailScheduleManager As SmartEInvoiceEmailScheduleManager = New SmartEInvoiceEmailScheduleManager(drScheduleList, FmyConnection)

                Try
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", DocumentNo, DocumentType))

                    DoAddLog("  Preparing email data sources...[1/9]")
                    ' Loads the report-query rows stored at generation time for this schedule and
                    ' item and hands them to the manager, which exposes them as
                    ' EmailReportDataSource.
                    Dim strSQLReportDataSource = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim sqlDataTableReportDataSource = New DataTable
                    Using sqlAdapter = New SqlDataAdapter(strSQLReportDataSource, sqlConn)
                        sqlAdapter.SelectCommand.CommandType = CommandType.Text
                        sqlAdapter.SelectCommand.CommandTimeout = 600
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEInvoiceEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEInvoiceEmailScheduleManager.EmailHeader.ItemNo)
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEInvoiceEmailScheduleManager.EmailHeader.AcCompanyID)
                        sqlAdapter.Fill(sqlDataTableReportDataSource)
                    End Using
                    myEInvoiceEmailScheduleManager.DoAddEmailReportDataSources(sqlDataTableReportDataSource)

                    DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")
                    Dim strSQL_CompanyProfile = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim sqlDataTable_CompanyProfile = New DataTable
                    Using sqlAdapter = New SqlDataAdapter(strSQL_CompanyProfile, sqlConn)
                        sqlAdapter.SelectCommand.CommandType = CommandType.Text
                        sqlAdapter.SelectCommand.CommandTimeout = 600
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEInvoiceEmailScheduleManager.EmailHeader.AcCompanyID)
                        sqlAdapter.Fill(sqlDataTable_CompanyProfile)
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
                    Dim strSQL_AcUserProfile = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim sqlDataTable_AcUserProfile = New DataTable
                    Using sqlAdapter = New SqlDataAdapter(strSQL_AcUserProfile, sqlConn)
                        sqlAdapter.SelectCommand.CommandType = CommandType.Text
                        sqlAdapter.SelectCommand.CommandTimeout = 600
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("AcUserID", myEInvoiceEmailScheduleManager.EmailHeader.AcUserID)
                        sqlAdapter.Fill(sqlDataTable_AcUserProfile)
                    End Using
                    myEInvoiceEmailScheduleManager.DoAddReportData_CompanyProfile(sqlDataTable_CompanyProfile, "Company Profile")
                    myEInvoiceEmailScheduleManager.DoAddReportData_UserProfile(sqlDataTable_AcUserProfile, "User Profile")

                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
                    myEInvoiceEmailScheduleManager.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")
                    ' ReportParams is excluded because DoAddReportData_ReportParams handled it
                    ' above. Every other source's stored DataSourceQuery runs as plain SQL text
                    ' with no parameters, so the values were bound into the text when it was
                    ' generated.
                    For Each sourceRow In myEInvoiceEmailScheduleManager.EmailReportDataSource
                        If sourceRow.DataSourceName.Equals("ReportParams") = False Then
                            Dim sqlDataTable As DataTable = New DataTable
                            Dim strSQLDataSource As String = sourceRow.DataSourceQuery
                            Using sqlAdapter = New SqlDataAdapter(strSQLDataSource, sqlConn)
                                sqlAdapter.SelectCommand.CommandType = CommandType.Text
                                sqlAdapter.SelectCommand.CommandTimeout = 600
                                sqlAdapter.Fill(sqlDataTable)
                            End Using
                            ' String.Equals is case-sensitive here. Rows from any source other
                            ' than "MasterData" never set the flag.
                            If sqlDataTable.Rows.Count > 0 Then
                                If sourceRow.DataSourceName.Equals("MasterData") Then
                                    IsEnabledMasterData = True
                                End If
                            End If
                            ' Every result is added under its source name, including empty ones,
                            ' so the report always receives a table for each stored source.
                            myEInvoiceEmailScheduleManager.DoAddReportData(sqlDataTable, sourceRow.DataSourceName)
                        End If
                    Next

                    DoAddLog("  Preparing report...[6/9]")
                    ' Nothing for the path and file name is the per-schedule case. The
                    ' consolidated sender passes a run folder and file name instead.
                    myEInvoiceEmailScheduleManager.DoReport_Build(Nothing, Nothing)

                    DoAddLog("  Sending email...[7/9]")
                    ' The outcome log below follows the same flags passed here. With
                    ' EnableEmailSendWithEmptyData False and MasterData returning zero rows, the
                    ' log reads "No email sent due to empty data.", yet the status is still
                    ' SUCCESS.
                    myEInvoiceEmailScheduleManager.DoReport_SendEmail(EnableEmailSendWithEmptyData, IsEnabledMasterData, False, Nothing)

                    DoAddLog("  Saving record state...[8/9]")
                    Dim tblEInvoiceEmail = New DataTable
                    ' Re-reads the detail row by schedule ID and item number. The command builder
                    ' derives the UPDATE from this SELECT, which needs a primary key or unique
                    ' column in the result.
                    Dim strSQL_AcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using sqlAdapter = New SqlDataAdapter(strSQL_AcEInvoiceEmailScheduleD, sqlConn)
                        sqlAdapter.SelectCommand.CommandType = CommandType.Text
                        sqlAdapter.SelectCommand.CommandTimeout = 600
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEInvoiceEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEInvoiceEmailScheduleManager.EmailHeader.ItemNo)
                        Dim sqlCommand = New SqlCommandBuilder(sqlAdapter)
                        sqlAdapter.Fill(tblEInvoiceEmail)
                        ' When no detail row matches, nothing is written and no error is raised.
                        If tblEInvoiceEmail.Rows.Count > 0 Then
                            Dim drEInvoiceEmail = tblEInvoiceEmail.Rows(0)
                            If myEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment IsNot Nothing Then
                                ' The value is cut to its first 100 characters, so a 130-character
                                ' name keeps characters 1 to 100. A Nothing name leaves the stored
                                ' value unchanged.
                                If myEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Length > 100 Then
                                    drEInvoiceEmail("FileNameAttachment") = myEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    drEInvoiceEmail("FileNameAttachment") = myEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment
                                End If
                            End If

                            drEInvoiceEmail("EmailSubject") = myEInvoiceEmailScheduleManager.EmailHeader.EmailSubject
                            drEInvoiceEmail("EmailMessageBodyMode") = myEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyMode
                            drEInvoiceEmail("EmailMessageBodyPlainText") = myEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
                            drEInvoiceEmail("EmailMessageBodyHTML") = myEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
                            drEInvoiceEmail("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                            drEInvoiceEmail("EmailProcessBy") = FProcessBy
                            ' AUTO is recorded only for the Auto trigger. Every other trigger
                            ' method is recorded as MANUAL.
                            If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                drEInvoiceEmail("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                            Else
                                drEInvoiceEmail("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                            End If
                            drEInvoiceEmail("EmailProcessDate") = EmailProcessDateTimeStart.Date
                            drEInvoiceEmail("EmailProcessDateTime") = EmailProcessDateTimeStart
                            drEInvoiceEmail("EmailSendStartDate") = EmailProcessDateTimeStart
                            drEInvoiceEmail("EmailSendEndDate") = Now
                            If EnableEmailSendWithEmptyData = True Then
                                drEInvoiceEmail("EmailProcessLog") = String.Format("Email sent successfully.")
                            Else
                                If IsEnabledMasterData = True Then
                                    drEInvoiceEmail("EmailProcessLog") = String.Format("Email sent successfully.")
                                Else
                                    drEInvoiceEmail("EmailProcessLog") = String.Format("No email sent due to empty data.")
                                End If
                            End If
                            ' A success resets the counter. The failure path adds one to the
                            ' stored value, so a row at 2 goes to 3 on a failed run and back to 0
                            ' on the next success.
                            drEInvoiceEmail("EmailRetrySendCount") = 0
                            drEInvoiceEmail("AcEmailBatchID") = myEInvoiceEmailScheduleManager.EmailHeader.FileBatchID
                            sqlAdapter.Update(tblEInvoiceEmail)
                        End If
                    End Using

                    DoAddLog("  Process completed.[9/9]")

                Catch ex As Exception
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)

                    '------------------
                    '-- Update state to Email Schedule --
                    '------------------
                    Dim tblEInvoiceEmail = New DataTable
                    Dim strSQL_AcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using sqlAdapter = New SqlDataAdapter(strSQL_AcEInvoiceEmailScheduleD, sqlConn)
                        sqlAdapter.SelectCommand.CommandType = CommandType.Text
                        sqlAdapter.SelectCommand.CommandTimeout = 600
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEInvoiceEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEInvoiceEmailScheduleManager.EmailHeader.ItemNo)
                        Dim sqlCommand = New SqlCommandBuilder(sqlAdapter)
                        sqlAdapter.Fill(tblEInvoiceEmail)
                        If tblEInvoiceEmail.Rows.Count > 0 Then
                            Dim drEInvoiceEmail = tblEInvoiceEmail.Rows(0)
                            If myEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment IsNot Nothing Then
                                If myEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Length > 100 Then
                                    drEInvoiceEmail("FileNameAttachment") = myEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    drEInvoiceEmail("FileNameAttachment") = myEInvoiceEmailScheduleManager.EmailHeader.FileNameAttachment
                                End If
                            End If

                            drEInvoiceEmail("EmailSubject") = myEInvoiceEmailScheduleManager.EmailHeader.EmailSubject
                            drEInvoiceEmail("EmailMessageBodyMode") = myEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyMode
                            drEInvoiceEmail("EmailMessageBodyPlainText") = myEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyPlainText
                            drEInvoiceEmail("EmailMessageBodyHTML") = myEInvoiceEmailScheduleManager.EmailHeader.EmailMessageBodyHTML
                            drEInvoiceEmail("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                            drEInvoiceEmail("EmailProcessBy") = FProcessBy
                            If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                drEInvoiceEmail("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                            Else
                                drEInvoiceEmail("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                            End If
                            drEInvoiceEmail("EmailProcessDate") = EmailProcessDateTimeStart.Date
                            drEInvoiceEmail("EmailProcessDateTime") = EmailProcessDateTimeStart
                            drEInvoiceEmail("EmailSendStartDate") = EmailProcessDateTimeStart
                            drEInvoiceEmail("EmailSendEndDate") = Now
                            drEInvoiceEmail("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)

                            ' A DBNull stored count makes Convert.ToInt32 throw inside this catch.
                            ' That exception reaches the outer handler, marks the run Failed and
                            ' skips the remaining schedules.
                            drEInvoiceEmail("EmailRetrySendCount") = Convert.ToInt32(drEInvoiceEmail("EmailRetrySendCount")) + 1
                            drEInvoiceEmail("AcEmailBatchID") = myEInvoiceEmailScheduleManager.EmailHeader.FileBatchID
                            sqlAdapter.Update(tblEInvoiceEmail)
                        End If
                    End Using
                Finally

                End Try

            Next
        Catch ex As Exception
            ' Errors outside the per-schedule handler, such as loading the pending list, end the
            ' run. They are recorded in SyncErrorLog and mark the run Failed.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Runs on success and on failure, so the sender's connection is closed and the label
            ' reset in every case.
            sqlConn.Close()
            lblProgress.Text = "-"
        End Try

    End Function

    ''' <summary>
    ''' Works in two phases. First each pending schedule's report is built into paramCustomFilePath,
    ''' and its header and send decision are collected. A schedule that fails here is only logged:
    ''' its detail row is not updated and it is left out of the zips. Then CreateZipBySize groups
    ''' the built files into zip archives. Each zip is mailed once, and the outcome is written to
    ''' every schedule whose header names that zip.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail_Consolidated(paramCustomFilePath As String) As Boolean
        Dim sourceEnable As Boolean = True
        Dim paramEnabledEmail = False

        '------------------
        '-- Get the list of SCHEDULED Email Schedule --
        '------------------
        Dim tblEmailScheduleList As DataTable = New DataTable
        Dim sqlConn As SqlConnection = New SqlConnection(myDBConnection.DBConnectionString)
        Try
            Dim strAcCompanyID As String = String.Empty
            Dim AcEInvoiceEmailScheduleMID As String = String.Empty
            Dim strSQLMessageReceiver = String.Empty
            Dim ReportTitle As String = String.Empty

            sqlConn.Open()
            Dim strSQL = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"

            Using sqlAdapter = New SqlDataAdapter(strSQL, sqlConn)
                sqlAdapter.SelectCommand.CommandType = CommandType.Text
                sqlAdapter.SelectCommand.CommandTimeout = 600
                sqlAdapter.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
                sqlAdapter.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                sqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
                sqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                sqlAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                sqlAdapter.Fill(tblEmailScheduleList)
            End Using

            Dim intItemProcessedSuccessCount As Integer = 0
            Dim intItemProcessedNGCount = 0
            Dim intItemProcessedCount As Integer = 0
            Dim intItemToProcessTotalCount = tblEmailScheduleList.Rows.Count

            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = intItemToProcessTotalCount

            Dim listEInvoiceEmailScheduleHeader = New List(Of SmartEInvoiceEmailScheduleHeader)
            Dim dictSendEmail As New Dictionary(Of SmartEInvoiceEmailScheduleHeader, Boolean)
            Dim strDocumentType As String = String.Empty
            Dim EnableEmailSendWithEmptyData As Boolean = True
            Dim IsEnabledMasterData As Boolean = False

            ' Captured once for the whole run, so every status row written by this sender shares
            ' the same process and send-start time.
            Dim EmailProcessDateTimeStart As DateTime = Now
            For Each drScheduleList As DataRow In tblEmailScheduleList.Rows
                ' Built outside the per-schedule Try, as in the other sender, so a constructor
                ' failure ends the whole run through the outer catch.
                Dim myEInvoiceEmailScheduleManager As SmartEInvoiceEmailScheduleManager = New SmartEInvoiceEmailScheduleManager(drScheduleList, FmyConnection)

                strAcCompanyID = drScheduleList("AcCompanyID").ToString

                AcEInvoiceEmailScheduleMID = drScheduleList("AcEInvoiceEmailScheduleMID").ToString
                Dim ScheduleDateTime As DateTime = Convert.ToDateTime(drScheduleList("ScheduleDateTime"))

                ReportTitle = drScheduleList("ReportTitle").ToString
                Dim DocumentNo As String = drScheduleList("DocumentNumber").ToString
                Dim DocumentType As String = drScheduleList("DocumentType").ToString
                ' The file name stored on the pending row is passed to DoReport_Build together
                ' with the run folder, which fixes where each report file lands.
                Dim FileNameAttachment As String = drScheduleList("FileNameAttachment").ToString

                ' These two flags are overwritten for each schedule. Their outcome is recorded per
                ' schedule once its report is built.
                EnableEmailSendWithEmptyData = IIf(drScheduleList("EnableEmailSendWithEmptyData").ToString = "Y", True, False)
                IsEnabledMasterData = False

                intItemProcessedCount = intItemProcessedCount + 1
                lblProgress.Text = String.Format("Preparing scheduled email attachment: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", AcEInvoiceEmailScheduleMID, ScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), ReportTitle, intItemProcessedCount.ToString, intItemToProcessTotalCount.ToString)
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()

                Try
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", DocumentNo, DocumentType))

                    DoAddLog("  Preparing email data sources...[1/6]")
                    Dim strSQLReportDataSource = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim sqlDataTableReportDataSource = New DataTable
                    Using sqlAdapter = New SqlDataAdapter(strSQLReportDataSource, sqlConn)
                        sqlAdapter.SelectCommand.CommandType = CommandType.Text
                        sqlAdapter.SelectCommand.CommandTimeout = 600
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEInvoiceEmailScheduleManager.EmailHeader.AcEInvoiceEmailScheduleMID)
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEInvoiceEmailScheduleManager.EmailHeader.ItemNo)
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEInvoiceEmailScheduleManager.EmailHeader.AcCompanyID)
                        sqlAdapter.Fill(sqlDataTableReportDataSource)
                    End Using
                    myEInvoiceEmailScheduleManager.DoAddEmailReportDataSources(sqlDataTableReportDataSource)

                    DoAddLog("  Preparing report dataset (Company Profile)...[2/6]")
                    Dim strSQL_CompanyProfile = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim sqlDataTable_CompanyProfile = New DataTable
                    Using sqlAdapter = New SqlDataAdapter(strSQL_CompanyProfile, sqlConn)
                        sqlAdapter.SelectCommand.CommandType = CommandType.Text
                        sqlAdapter.SelectCommand.CommandTimeout = 600
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEInvoiceEmailScheduleManager.EmailHeader.AcCompanyID)
                        sqlAdapter.Fill(sqlDataTable_CompanyProfile)
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/6]")
                    Dim strSQL_AcUserProfile = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim sqlDataTable_AcUserProfile = New DataTable
                    Using sqlAdapter = New SqlDataAdapter(strSQL_AcUserProfile, sqlConn)
                        sqlAdapter.SelectCommand.CommandType = CommandType.Text
                        sqlAdapter.SelectCommand.CommandTimeout = 600
                        sqlAdapter.SelectCommand.Parameters.AddWithValue("AcUserID", myEInvoiceEmailScheduleManager.EmailHeader.AcUserID)
                        sqlAdapter.Fill(sqlDataTable_AcUserProfile)
                    End Using
                    myEInvoiceEmailScheduleManager.DoAddReportData_CompanyProfile(sqlDataTable_CompanyProfile, "Company Profile")
                    myEInvoiceEmailScheduleManager.DoAddReportData_UserProfile(sqlDataTable_AcUserProfile, "User Profile")

                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/6]")
                    myEInvoiceEmailScheduleManager.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/6]")
                    For Each sourceRow In myEInvoiceEmailScheduleManager.EmailReportDataSource
                        If sourceRow.DataSourceName.Equals("ReportParams") = False Then
                            Dim sqlDataTable As DataTable = New DataTable
                            Dim strSQLDataSource As String = sourceRow.DataSourceQuery
                            Using sqlAdapter = New SqlDataAdapter(strSQLDataSource, sqlConn)
                                sqlAdapter.SelectCommand.CommandType = CommandType.Text
                                sqlAdapter.SelectCommand.CommandTimeout = 600
                                sqlAdapter.Fill(sqlDataTable)
                            End Using
                            If sqlDataTable.Rows.Count > 0 Then
                                If sourceRow.DataSourceName.Equals("MasterData") Then
                                    IsEnabledMasterData = True
                                End If
                            End If
                            myEInvoiceEmailScheduleManager.DoAddReportData(sqlDataTable, sourceRow.DataSourceName)
                        End If
                    Next

                    DoAddLog("  Preparing report...[6/6]")
                    ' Unlike the per-schedule sender, nothing is mailed at this point. The built
                    ' file waits in the run folder for zipping.
                    myEInvoiceEmailScheduleManager.DoReport_Build(paramCustomFilePath, FileNameAttachment)

                    ' A header is recorded only after its report has been built, so every entry in
                    ' the list and the dictionary has a file in the run folder.
                    listEInvoiceEmailScheduleHeader.Add(myEInvoiceEmailScheduleManager.EmailHeader)
                    ' The dictionary is keyed by the header object itself. The value is True when
                    ' empty-data sending is enabled or MasterData returned rows. With the flag "N"
                    ' and an empty MasterData result it is False.
                    dictSendEmail(myEInvoiceEmailScheduleManager.EmailHeader) = EnableEmailSendWithEmptyData OrElse IsEnabledMasterData

                Catch ex As Exception
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)

                End Try
            Next

            Dim intItemTotalZipFileSize As Integer = 0
            Dim strAttachmentZipNamePrefix As String = String.Empty
            ' When no report was built, nothing is zipped, mailed or written back, and "Process
            ' completed." is not logged.
            If listEInvoiceEmailScheduleHeader.Count > 0 Then
                CreateZipBySize(paramCustomFilePath, strAttachmentZipNamePrefix, intItemTotalZipFileSize, listEInvoiceEmailScheduleHeader)
                ' CreateZipBySize receives the prefix and the total size variables, and the code
                ' reads both afterwards. The zip branch runs only when the size comes back above
                ' zero, and the prefix then selects the zip files in the folder.
                If intItemTotalZipFileSize > 0 Then
                    Dim strAttachmentZipFileName As String = String.Empty
                        Dim intCount As Integer = 1
                        ' Zips are ordered by the number left after removing the prefix. With
                        ' prefix P, the files P1, P2 and P10 are sent in the order 1, 2, 10 rather
                        ' than in string order. A remainder that is not a number sorts as 0,
                        ' because TryParse leaves 0 on failure.
                        Dim listZipFiles = Directory.GetFiles(paramCustomFilePath, strAttachmentZipNamePrefix + "*.zip").OrderBy(Function(f)
                                                                                                                                  Dim strFilenameWithoutExt As String = Path.GetFileNameWithoutExtension(f)
                                                                                                                                  Dim childNumber As Integer = 0
                                                                                                                                  Int32.TryParse(strFilenameWithoutExt.Replace(strAttachmentZipNamePrefix, ""), childNumber)
                                                                                                                                  Return childNumber
                                                                                                                              End Function)
                        Dim intZipFileCount As Integer = listZipFiles.Count()
                        For Each zipFilePath In listZipFiles
                            strAttachmentZipFileName = zipFilePath
                            Dim blnIsZipEmailSent As Boolean = False
                            Try
                            ' The header's AttachmentZipFileName must equal the full path that
                            ' GetFiles returns, or the header matches no zip and its row is never
                            ' updated.
                            Dim listEInvoiceEmailScheduleHeaderByAttachmentZipFileName = listEInvoiceEmailScheduleHeader.Where(Function(x) x.AttachmentZipFileName = zipFilePath).ToList()
                            ' Each distinct invoice date appears once, as yyyyMMdd, in ascending
                            ' order, joined by underscores. Three headers on two distinct days
                            ' give two parts.
                            Dim strEInvoiceDateConcat As String = String.Join("_", listEInvoiceEmailScheduleHeaderByAttachmentZipFileName.Select(Function(x) x.EInvoiceDate.ToString("yyyyMMdd")).Distinct().OrderBy(Function(x) x))

                            DoAddLog($"  Sending email [{intCount}/{intZipFileCount}...")
                            ' Every zip's email is configured from
                            ' listEInvoiceEmailScheduleHeader(0), the first header built in this
                            ' run, and uses the sender's own open connection.
                            Dim myEInvoiceEmailScheduleManager_temp As New SmartEInvoiceEmailScheduleManager(listEInvoiceEmailScheduleHeader(0), sqlConn)
                            myEInvoiceEmailScheduleManager_temp.IsCustomScript = True
                            myEInvoiceEmailScheduleManager_temp.IsCustomScriptEnableConsoEmail = True
                            myEInvoiceEmailScheduleManager_temp.strEInvoiceDateConcat = strEInvoiceDateConcat
                            ' A zip is mailed as having data when any of its headers has True in
                            ' the dictionary.
                            Dim blnSendZip As Boolean = listEInvoiceEmailScheduleHeaderByAttachmentZipFileName.Any(Function(x) dictSendEmail(x))
                            myEInvoiceEmailScheduleManager_temp.DoReport_SendEmail(False, blnSendZip, True, zipFilePath)
                            ' Set as soon as the send returns. If the status writes below then
                            ' fail, the catch filter excludes every header of this zip, so a zip
                            ' that was sent is never marked FAILED.
                            blnIsZipEmailSent = True
                            ' The counter advances only after a successful send, so after a
                            ' failure the next zip's log line repeats the same number.
                            intCount = intCount + 1

                            '------------------
                            '-- Update state to Email Schedule --
                            '------------------
                            DoAddLog("  Saving record state...")
                            For Each myEInvoiceEmailScheduleHeader In listEInvoiceEmailScheduleHeaderByAttachmentZipFileName
                                Dim tblEInvoiceEmail = New DataTable
                                Dim strSQL_AcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                                Using sqlAdapter = New SqlDataAdapter(strSQL_AcEInvoiceEmailScheduleD, sqlConn)
                                    sqlAdapter.SelectCommand.CommandType = CommandType.Text
                                    sqlAdapter.SelectCommand.CommandTimeout = 600
                                    sqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEInvoiceEmailScheduleHeader.AcEInvoiceEmailScheduleMID)
                                    sqlAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEInvoiceEmailScheduleHeader.ItemNo)
                                    Dim sqlCommand = New SqlCommandBuilder(sqlAdapter)
                                    sqlAdapter.Fill(tblEInvoiceEmail)
                                    If tblEInvoiceEmail.Rows.Count > 0 Then
                                        Dim drEInvoiceEmail = tblEInvoiceEmail.Rows(0)
                                        If myEInvoiceEmailScheduleHeader.FileNameAttachment IsNot Nothing Then
                                            If myEInvoiceEmailScheduleHeader.FileNameAttachment.Length > 100 Then
                                                drEInvoiceEmail("FileNameAttachment") = myEInvoiceEmailScheduleHeader.FileNameAttachment.Substring(0, 100)
                                            Else
                                                drEInvoiceEmail("FileNameAttachment") = myEInvoiceEmailScheduleHeader.FileNameAttachment
                                            End If
                                        End If

                                        drEInvoiceEmail("EmailSubject") = myEInvoiceEmailScheduleHeader.EmailSubject
                                        drEInvoiceEmail("EmailMessageBodyMode") = myEInvoiceEmailScheduleHeader.EmailMessageBodyMode
                                        drEInvoiceEmail("EmailMessageBodyPlainText") = myEInvoiceEmailScheduleHeader.EmailMessageBodyPlainText
                                        drEInvoiceEmail("EmailMessageBodyHTML") = myEInvoiceEmailScheduleHeader.EmailMessageBodyHTML
                                        drEInvoiceEmail("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                                        drEInvoiceEmail("EmailProcessBy") = FProcessBy
                                        If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                            drEInvoiceEmail("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                        Else
                                            drEInvoiceEmail("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                        End If
                                        drEInvoiceEmail("EmailProcessDate") = EmailProcessDateTimeStart.Date
                                        drEInvoiceEmail("EmailProcessDateTime") = EmailProcessDateTimeStart
                                        drEInvoiceEmail("EmailSendStartDate") = EmailProcessDateTimeStart
                                        drEInvoiceEmail("EmailSendEndDate") = Now
                                        ' The status is SUCCESS for every header in a sent zip.
                                        ' Only the log text tells apart headers that had data to
                                        ' send from those that had none.
                                        If dictSendEmail(myEInvoiceEmailScheduleHeader) = True Then
                                            drEInvoiceEmail("EmailProcessLog") = String.Format("Email sent successfully.")
                                        Else
                                            drEInvoiceEmail("EmailProcessLog") = String.Format("No email sent due to empty data.")
                                        End If
                                        drEInvoiceEmail("EmailRetrySendCount") = 0
                                        drEInvoiceEmail("AcEmailBatchID") = myEInvoiceEmailScheduleHeader.FileBatchID
                                        sqlAdapter.Update(tblEInvoiceEmail)
                                    End If
                                End Using
                            Next

                    Catch ex As Exception
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine(ex.Message)

                        '------------------
                        '-- Update state to Email Schedule --
                        '------------------
                        Dim listEInvoiceEmailScheduleHeaderFailed = listEInvoiceEmailScheduleHeader.Where(Function(x) Not blnIsZipEmailSent AndAlso x.AttachmentZipFileName = strAttachmentZipFileName).ToList()
                        For Each myEInvoiceEmailScheduleHeader In listEInvoiceEmailScheduleHeaderFailed
                            Dim tblEInvoiceEmail = New DataTable
                            Dim strSQL_AcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                            Using sqlAdapter = New SqlDataAdapter(strSQL_AcEInvoiceEmailScheduleD, sqlConn)
                                sqlAdapter.SelectCommand.CommandType = CommandType.Text
                                sqlAdapter.SelectCommand.CommandTimeout = 600
                                sqlAdapter.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEInvoiceEmailScheduleHeader.AcEInvoiceEmailScheduleMID)
                                sqlAdapter.SelectCommand.Parameters.AddWithValue("ItemNo", myEInvoiceEmailScheduleHeader.ItemNo)
                                Dim sqlCommand = New SqlCommandBuilder(sqlAdapter)
                                sqlAdapter.Fill(tblEInvoiceEmail)
                                If tblEInvoiceEmail.Rows.Count > 0 Then
                                    Dim drEInvoiceEmail = tblEInvoiceEmail.Rows(0)
                                    If myEInvoiceEmailScheduleHeader.FileNameAttachment IsNot Nothing Then
                                        If myEInvoiceEmailScheduleHeader.FileNameAttachment.Length > 100 Then
                                            drEInvoiceEmail("FileNameAttachment") = myEInvoiceEmailScheduleHeader.FileNameAttachment.Substring(0, 100)
                                        Else
                                            drEInvoiceEmail("FileNameAttachment") = myEInvoiceEmailScheduleHeader.FileNameAttachment
                                        End If
                                    End If

                                    drEInvoiceEmail("EmailSubject") = myEInvoiceEmailScheduleHeader.EmailSubject
                                    drEInvoiceEmail("EmailMessageBodyMode") = myEInvoiceEmailScheduleHeader.EmailMessageBodyMode
                                    drEInvoiceEmail("EmailMessageBodyPlainText") = myEInvoiceEmailScheduleHeader.EmailMessageBodyPlainText
                                    drEInvoiceEmail("EmailMessageBodyHTML") = myEInvoiceEmailScheduleHeader.EmailMessageBodyHTML
                                    drEInvoiceEmail("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                                    drEInvoiceEmail("EmailProcessBy") = FProcessBy
                                    If SyncTriggerMethod = SyncTriggerMethodEnum.Auto Then
                                        drEInvoiceEmail("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                    Else
                                        drEInvoiceEmail("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                    End If
                                    drEInvoiceEmail("EmailProcessDate") = EmailProcessDateTimeStart.Date
                                    drEInvoiceEmail("EmailProcessDateTime") = EmailProcessDateTimeStart
                                    drEInvoiceEmail("EmailSendStartDate") = EmailProcessDateTimeStart
                                    drEInvoiceEmail("EmailSendEndDate") = Now
                                    drEInvoiceEmail("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)

                                    ' As in the per-schedule sender, a DBNull stored count makes
                                    ' Convert.ToInt32 throw inside this catch, and the outer
                                    ' handler then marks the run Failed.
                                    drEInvoiceEmail("EmailRetrySendCount") = Convert.ToInt32(drEInvoiceEmail("EmailRetrySendCount")) + 1
                                    drEInvoiceEmail("AcEmailBatchID") = myEInvoiceEmailScheduleHeader.FileBatchID
                                    sqlAdapter.Update(tblEInvoiceEmail)
                                End If
                            End Using
                        Next
                    End Try
                        Next

                        ' Logged after every zip has been attempted, whether or not each send
                        ' succeeded.
                        DoAddLog("  Process completed.")
                End If
            End If

        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            sqlConn.Close()
            lblProgress.Text = "-"
        End Try

    End Function

    ''' <summary>
    ''' Reads the CustomScript options and then creates a schedule for each task document. Any
    ''' exception stops generation and writes one task log entry. Afterwards the connection is
    ''' closed and a sender runs even if generation failed, so schedules saved before the failure
    ''' are still processed. SyncStatus is set to Success when generation completes, and a sender's
    ''' outer failure can still change it to Failed.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()

        Dim paramEnabledEmail = False

        ' A failed open is logged here. The task queries below use this connection, and an error
        ' they raise is handled by the catch further down.
        FmyConnection = New SqlConnection(myDBConnection.DBConnectionString)
        Try
            FmyConnection.Open()
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
        End Try

        ' This timestamp string, with millisecond precision, is passed to AddToTaskLog as the
        ' first argument. Only the failure path writes a task log.
        Dim dteEInvoiceLastSyncDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intTaskLogCount As Integer = 1
        Dim blnIsSuccess As Boolean = False
        Dim strIsSuccess As String
        Dim strErrorLog As String = String.Empty
        Dim dteLogDateTimeStart As DateTime = Now
        Dim dteLogDateTimeEnd As DateTime = Now
        Dim strDocumentDate As String = String.Empty
        Dim strTransID_Ref As String = String.Empty
        Dim intItemProcessedCount As Integer = 0
        Dim intItemTotalSuccessCount As Integer = 0
        Dim intItemTotalNGCount As Integer = 0


        Dim intItemToProcessTotalCount As Integer = 0
        pbarMaster.Properties.Maximum = 0
        pbarMaster.Position = 0

        Dim myEInvoiceApi = New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        '------------------
        '-- Declare Variable for Consolidated Email --
        '------------------
        Dim EnableEmailConso As Boolean = False
        Dim IsCustomEmailTo As Boolean = False
        Dim CustomEmailTo As String = String.Empty
        Dim CustomFileName As String = String.Empty
        Dim strCustomFilePath As String = Nothing
        Dim sqlDocumentSyncLog_Last As String = Nothing
        Dim IsCustomEmailTask As Boolean = False

        Try
            ' Options come from XML keys in CustomScript. Boolean.TryParse accepts "True" or
            ' "False" in any letter case. Any other or missing text yields False, because TryParse
            ' writes False to its argument on failure and IIf then returns False. So "true" turns
            ' consolidation on and "yes" leaves it off.
            If String.IsNullOrEmpty(CustomScript) = False Then
                EnableEmailConso = IIf(Boolean.TryParse(GetXmlValue(CustomScript, "ConsolidateEmail"), EnableEmailConso), EnableEmailConso, False)

                IsCustomEmailTo = IIf(Boolean.TryParse(GetXmlValue(CustomScript, "IsCustomize_MailTo"), IsCustomEmailTo), IsCustomEmailTo, False)
                ' Read whenever CustomScript is present, but used only when IsCustomize_MailTo
                ' parses as True.
                CustomEmailTo = GetXmlValue(CustomScript, "Customize_MailTo")

                CustomFileName = GetXmlValue(CustomScript, "CustomFileName")
                ' One folder per run, named with the timestamp down to the second, under the
                ' attachment root and FReportObjectID. EnableEmailConso can become True only
                ' inside this branch, so the consolidated sender always receives a folder path.
                strCustomFilePath = $"{Application.StartupPath}\Email\Schedule\EInvoice\{FReportObjectID}\{Now.ToString("yyyyMMddHHmmss")}"

                ' Any non-empty CustomScript marks the run as a custom email task. It is sent as
                ' "Y" to the document selection procedure.
                IsCustomEmailTask = True
            End If

            ' Selects this task type's tasks for the document type and company, from
            ' GetLastSyncDateByType onwards. The document selection below uses the same last-sync
            ' date.
            Dim cmdTask As SymeTra = New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")
            cmdTask.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
            cmdTask.SetParameter("DocumentType", FDocumentType, True)
            cmdTask.SetParameter("AcCompanyID", AcCompanyID, True)
            cmdTask.SetParameter("LastSyncDate", GetLastSyncDateByType())
            ' If the connection failed to open earlier, this call raises the error, and the catch
            ' below ends generation.
            Dim tbl_Task As DataTable = cmdTask.ExecuteDataTable(FmyConnection)

            intItemToProcessTotalCount = tbl_Task.Rows.Count
            For Each dr_Task As DataRow In tbl_Task.Rows
                intItemProcessedCount = intItemProcessedCount + 1

                Dim AcEInvoiceEmailMID As String = dr_Task("AcEInvoiceEmailMID").ToString
                Dim strAcEInvoiceTaskMID As String = dr_Task("AcEInvoiceTaskMID").ToString
                ' Taken from the task's own AcEInvoiceProjectMID rather than from the task row, so
                ' every generated master row carries this task's project.
                Dim strAcEInvoiceProjectMID As String = AcEInvoiceProjectMID
                Dim AcCompanyEmailSettingID As String = dr_Task("AcCompanyEmailSettingID").ToString
                Dim AcCompanyEmailMessageID As String = dr_Task("AcCompanyEmailMessageID").ToString
                Dim strEmailTo = String.Empty
                Dim Email_CC As String = dr_Task("Email_CC").ToString
                Dim Email_BCC As String = dr_Task("Email_BCC").ToString
                Dim AcObjectID As String = dr_Task("AcObjectID").ToString
                Dim AcReportFormatID As String = dr_Task("AcReportFormatID").ToString
                Dim ReportTitle As String = dr_Task("ReportTitle").ToString
                ' Both schedule bounds are today at midnight. The detail's ScheduleDate and
                ' ScheduleDateTime are later copied from ScheduleDateFrom, so each generated email
                ' is scheduled for midnight today.
                Dim ScheduleDateFrom As DateTime = Today
                Dim ScheduleDateTo As DateTime = Today
                Dim AcUserID As String = dr_Task("AcUserID").ToString
                Dim CreateBy As String = FProcessBy
                Dim CreateDate As DateTime = Now

                Dim EmailSubject As String = dr_Task("EmailSubject").ToString
                Dim EmailMessageBodyMode As String = dr_Task("EmailMessageBodyMode").ToString
                Dim EmailMessageBodyPlainText As String = dr_Task("EmailMessageBodyPlainText").ToString
                Dim EmailMessageBodyHTML As String = dr_Task("EmailMessageBodyHTML").ToString


                lblProgress.Text = String.Format("Process activate tasks:  {0}...[{1}/{2}]", strAcEInvoiceTaskMID, intItemProcessedCount.ToString, intItemToProcessTotalCount.ToString)
                DoAddLog(lblProgress.Text)

                Dim cmdDocList As SymeTra = New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t, @IsCustomEmailTask#s")
                cmdDocList.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
                cmdDocList.SetParameter("DocumentType", FDocumentType, True)
                cmdDocList.SetParameter("AcEInvoiceEmailMID", AcEInvoiceEmailMID, True)
                cmdDocList.SetParameter("AcCompanyID", AcCompanyID, True)
                cmdDocList.SetParameter("LastSyncDate", GetLastSyncDateByType())
                cmdDocList.SetParameter("IsCustomEmailTask", IIf(IsCustomEmailTask, "Y", "N"))
                Dim tbl_Detail As DataTable = cmdDocList.ExecuteDataTable(FmyConnection)

                Dim intDocProcessedCount As Integer = 0
                Dim intDocToProcessTotalCount As Integer = tbl_Detail.Rows.Count
                ' The bar is re-scaled for each task to that task's document count and restarted
                ' from zero.
                pbarMaster.Properties.Maximum = intDocToProcessTotalCount
                pbarMaster.Position = 0
                Application.DoEvents()

                For Each drD As DataRow In tbl_Detail.Rows
                    intDocProcessedCount = intDocProcessedCount + 1
                    Dim DocumentSource As String = drD("DocumentSource").ToString
                    Dim DocumentType As String = drD("DocumentType").ToString
                    Dim DocumentNumber As String = drD("DocumentNumber").ToString
                    Dim AcLocationID As String = drD("AcLocationID").ToString
                    ' A DBNull document date makes Convert.ToDateTime throw, which ends generation
                    ' for every remaining task.
                    Dim DocumentDate As Date = Convert.ToDateTime(drD("DocumentDate"))
                    Dim DocumentCardID As String = drD("DocumentCardID").ToString
                    Dim ReferenceNumber As String = drD("ReferenceNumber").ToString

                    If IsCustomEmailTo = True Then
                        strEmailTo = CustomEmailTo
                    Else
                        ' Buyer addresses are split on commas and semicolons, trimmed, stripped of
                        ' blanks and joined with commas. A value such as "A; ;B," becomes "A,B".
                        Dim arr_strEmailTo = drD("EInvoiceRegEmail_Buyer").ToString.Split(","c, ";"c).Select(Function(s) s.Trim).Where(Function(s) s.Length > 0).ToArray
                        strEmailTo = String.Join(",", arr_strEmailTo)
                    End If


                    lblProgress.Text = String.Format("  Generate scheduled email for Document: {0}...[{1}/{2}]", DocumentNumber, intDocProcessedCount.ToString, intDocToProcessTotalCount.ToString)
                    DoAddLog(lblProgress.Text)
                    pbarMaster.Position += 1
                    Application.DoEvents()

                    Dim myEInvoiceEmailScheduleM As New Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM

                    With myEInvoiceEmailScheduleM
                        ' Each document gets a new master row with its own GUID and the task row's
                        ' AcEInvoiceEmailMID, and each detail row receives a new GUID as well.
                        .AcEInvoiceEmailScheduleMID = Guid.NewGuid.ToString
                        .AcEInvoiceEmailMID = AcEInvoiceEmailMID
                        .AcEInvoiceTaskMID = strAcEInvoiceTaskMID
                        .AcEInvoiceProjectMID = strAcEInvoiceProjectMID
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

                        .Email_TO = strEmailTo
                        .Email_CC = Email_CC
                        .Email_BCC = Email_BCC

                        .AcObjectID = AcObjectID
                        .AcReportFormatID = AcReportFormatID
                        .ScheduleDateFrom = ScheduleDateFrom
                        .ScheduleDateTo = ScheduleDateTo

                        .AcUserID = AcUserID
                        .CreateBy = CreateBy
                        .CreateDate = CreateDate
                        .EditBy = CreateBy
                        .EditDate = CreateDate
                        .Stamp = 0
                    End With

                    Dim myEInvoiceEmailScheduleD As New List(Of Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD)
                    Dim myEInvoiceEmailScheduleD_Item As New Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD
                    ' The default output folder is shared by all runs. The next branch replaces it
                    ' with the per-run folder when consolidating.
                    Dim AttachmentOutputPath = String.Concat(Application.StartupPath, "\", "Email", "\", "Schedule", "\", "EInvoice", "\", FReportObjectID)
                    Dim AttachmentExtension = ".pdf"
                    Dim AttachmentFileName = String.Empty
                    Dim strFileNamePattern As String = String.Empty
                    ' Without CustomFileName, the name is title-based, with the document number
                    ' added when consolidating. With it, the tokens are merged with the document type
                    ' and number. Either result is passed through the file-name correction.
                    If String.IsNullOrEmpty(CustomFileName) Then
                        ' Without a custom name, the title is used, followed by an underscore and
                        ' the document number when consolidating. A title "T" and number "N1" give
                        ' "T_N1" consolidated and "T" otherwise.
                        strFileNamePattern = SmartLib.DoFileNameAutoCorrection(If(EnableEmailConso, String.Format("{0}_{1}", ReportTitle, DocumentNumber), ReportTitle))
                    Else
                        strFileNamePattern = SmartLib.DoFileNameAutoCorrection(DoFileNameByMergeToken(DocumentType, DocumentNumber, CustomFileName))
                    End If

                    If EnableEmailConso = True Then
                        AttachmentOutputPath = strCustomFilePath
                    End If
                    AttachmentFileName = String.Format("{0}\{1}{2}", AttachmentOutputPath, strFileNamePattern, AttachmentExtension)
                    ' CreateDirectory also creates any missing parent folders. The folder exists
                    ' before anything is saved, even if the save below fails.
                    If Directory.Exists(AttachmentOutputPath) = False Then Directory.CreateDirectory(AttachmentOutputPath)

                    With myEInvoiceEmailScheduleD_Item
                        .AcEInvoiceEmailScheduleDID = Guid.NewGuid.ToString
                        .AcEInvoiceEmailScheduleMID = myEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                        ' Must match the ItemNo on the report-query rows.
                        ' DoGenerate_AcEInvoiceEmailScheduleDReportQuery copies it from this item,
                        ' and the senders load data sources by schedule ID and ItemNo.
                        .ItemNo = 1
                        .ItemDisplaySeq = 1
                        .AcCompanyID = myEInvoiceEmailScheduleM.AcCompanyID

                        .ScheduleDate = myEInvoiceEmailScheduleM.ScheduleDateFrom
                        .ScheduleDateTime = myEInvoiceEmailScheduleM.ScheduleDateFrom

                        ' All three report dates are the document date, so the parameter row and
                        ' every data source procedure receive a one-day range.
                        .Report_AsAtDate = DocumentDate
                        .Report_DateFrom = DocumentDate
                        .Report_DateTo = DocumentDate

                        .FileAttachment = Nothing
                        ' Only the name and the fixed ".pdf" extension are stored. The sender
                        ' supplies the folder when it builds the report.
                        .FileNameAttachment = String.Format("{0}{1}", strFileNamePattern, AttachmentExtension)
                        .FileIsPasswordProtected = "N"

                        .FilePassword = String.Empty
                        .EmailSubject = EmailSubject
                        .EmailMessageBodyMode = EmailMessageBodyMode
                        .EmailMessageBodyPlainText = EmailMessageBodyPlainText
                        .EmailMessageBodyHTML = EmailMessageBodyHTML
                        ' The initial status comes from SmartEInvoiceEmailScheduleManager's enum,
                        ' while both senders write SUCCESS and FAILED from
                        ' SmartEmailScheduleManager's enums.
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
                        .CreateBy = myEInvoiceEmailScheduleM.CreateBy
                        .CreateDate = myEInvoiceEmailScheduleM.CreateDate
                        .EditBy = myEInvoiceEmailScheduleM.EditBy
                        .EditDate = myEInvoiceEmailScheduleM.EditDate
                        .Stamp = myEInvoiceEmailScheduleM.Stamp
                        ' Stored as "N". The senders read this flag from the pending-schedule
                        ' result and treat anything other than "Y" as off.
                        .EnableEmailSendWithEmptyData = "N"
                    End With
                    myEInvoiceEmailScheduleD.Add(myEInvoiceEmailScheduleD_Item)

                    Dim myEInvoiceEmailScheduleDReportQuery As New List(Of Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
                    ' Fills the report-query list for this document. Its return value is not
                    ' checked, so only an exception stops the document here.
                    Me.DoGenerate_AcEInvoiceEmailScheduleDReportQuery(myEInvoiceEmailScheduleDReportQuery, myEInvoiceEmailScheduleD_Item, myEInvoiceEmailScheduleM)

                    ''------------------
                    ''-- Save all detail to database --
                    ''------------------
                    Dim strError As String = String.Empty
                    ' One failed save throws, which ends generation for all remaining documents
                    ' and tasks. Documents saved before it stay committed, since each save has its
                    ' own transaction.
                    If Me.DoSaveToDatabase(myEInvoiceEmailScheduleM, myEInvoiceEmailScheduleD, myEInvoiceEmailScheduleDReportQuery, strError) = False Then
                        Throw New Exception("Failed to save to database. " & strError)
                    End If
                    lblProgress.Text = String.Format("    Generated scheduled email for Document saved to database.")
                    DoAddLog(lblProgress.Text)
                Next
            Next

            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0
            lblProgress.Text = String.Format("Process completed.")
            Application.DoEvents()
            ' Set only after every task's documents were generated and saved. The sender that runs
            ' afterwards can still set Failed.
            SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            ' Records a single task log entry for the failure, with zero counts and the elapsed
            ' time in milliseconds. An end time 2.5 seconds after the start gives 2500.
            blnIsSuccess = False
            strErrorLog = ex.Message
            lblProgress.Text = String.Format("Process completed with errors.")
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()
            dteLogDateTimeEnd = Now
            AddToTaskLog(dteEInvoiceLastSyncDateTime, intTaskLogCount, blnIsSuccess, strErrorLog, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, dteLogDateTimeStart, dteLogDateTimeEnd, Convert.ToInt64((dteLogDateTimeEnd - dteLogDateTimeStart).TotalMilliseconds))
        End Try

        ' Errors while closing are ignored, so a failed close never prevents the sender from
        ' running.
        Try
            FmyConnection.Close()
        Catch ex As Exception

        End Try

        ' The sender runs whether generation succeeded or not. Consolidation is used only when
        ' CustomScript enabled it, and the run folder chosen above is passed in.
        If EnableEmailConso = True Then
            DoSendScheduledEInvoiceEmail_Consolidated(strCustomFilePath)
        Else
            DoSendScheduledEInvoiceEmail()
        End If

    End Sub

End Class

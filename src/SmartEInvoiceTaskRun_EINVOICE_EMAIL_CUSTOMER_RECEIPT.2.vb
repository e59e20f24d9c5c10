' Turns customer receipts picked by the active e-invoice email tasks into scheduled email records,
' and then sends every pending scheduled email for this task. DoSyncData drives the work. It first
' runs the base sync. It then reads each task and that task's documents, and builds one schedule
' header, one detail row and a list of report query rows for each document.
' DoGenerate_AcEInvoiceEmailScheduleDReportQuery builds the query rows and DoSaveToDatabase
' inserts them. After that pass, whether it succeeded or failed, DoSendScheduledEInvoiceEmail
' reloads the pending schedules, runs their stored queries, builds and mails each report, and
' writes SUCCESS or FAILED back to the detail row.
Imports ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule
Imports DevExpress.Export.Xl
Imports DevExpress.Office.Utils
Imports DevExpress.XtraRichEdit.Layout
Imports MailBee.Mime
Imports DevExpress.Data.ODataLinq.Helpers
Imports System.Windows.Forms

''' <summary>
''' Members used here but not declared in this class form the state the methods share. These include
''' AcCompanyID, AcEInvoiceProjectMID, myDBConnection, pbarMaster, lblProgress, SyncErrorLog,
''' SyncStatus and SyncTriggerMethod.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_RECEIPT
    Inherits SmartEInvoiceTaskBase

    ''' <summary>
    ''' DoSyncData replaces this instance with a connection built from myDBConnection before opening
    ''' it. That connection serves only the task and document selection, and it is closed before
    ''' sending begins.
    ''' </summary>
    Private FmyConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Serves as both the name of the parameters DataTable and the DataSourceName of the first
    ''' report query row. DoSendScheduledEInvoiceEmail skips the data source named with the literal
    ''' "ReportParams", so the two values must stay equal or the parameter row would be run as an
    ''' ordinary query.
    ''' </summary>
    Private FTableReportParams As String = "ReportParams"
    ''' <summary>
    ''' Table name for the registered data source rows that are serialized together with the
    ''' parameters table.
    ''' </summary>
    Private FTableReportDataSource As String = "ReportDataSource"
    ''' <summary>
    ''' Key for the stored procedure override lookups and the custom data source lookup. It is also
    ''' the last folder of the directory the attachment name is built for.
    ''' </summary>
    Private FReportObjectID As String = "ims71420AcCusReceiptM"
    ''' <summary>
    ''' Written as CreateBy and EditBy on generated schedule rows, and as EmailProcessBy when a send
    ''' outcome is recorded.
    ''' </summary>
    Private FProcessBy As String = "PROCESS MANAGER"
    ''' <summary>
    ''' Passed as DocumentType both to task and document selection and to the pending email query,
    ''' so generation and sending see the same kind of document.
    ''' </summary>
    Private FDocumentType As String = "Customer Receipt"

    ''' <summary>
    ''' Only forwards the trigger method to the base. Later, the sending step compares
    ''' SyncTriggerMethod with AutoSync to record AUTO or MANUAL as the process method.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' Set at construction, so the task id exists before any sync runs. Its ToString, the enum
        ' member name, is the value the stored procedures receive.
        AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_RECEIPT
    End Sub

    ''' <summary>
    ''' Inserts one schedule header, its detail rows and its report query rows as new rows. The
    ''' ByRef parameters are only read. On any exception, the message is copied into paramError and
    ''' the method returns False instead of throwing. DoSyncData turns that False into an exception
    ''' of its own.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM, ByRef paramMyAcEInvoiceEmailScheduleD As List(Of AcEInvoiceEmailScheduleD), ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of AcEInvoiceEmailScheduleDReportQuery), ByRef paramError As String) As Boolean
        Dim Result As Boolean = False
        Dim strSQLForSchemaAndAdapter As String
        Dim daAcEInvoiceEmailScheduleM As SqlClient.SqlDataAdapter
        Dim cbAcEInvoiceEmailScheduleM As SqlClient.SqlCommandBuilder
        Dim strSQLForSchemaAndAdapterAcEInvoiceEmailScheduleD As String
        Dim daAcEInvoiceEmailScheduleD As SqlClient.SqlDataAdapter
        Dim cbAcEInvoiceEmailScheduleD As SqlClient.SqlCommandBuilder
        Dim strSQLForSchemaAndAdapterAcEInvoiceEmailScheduleDReportQuery As String
        Dim daAcEInvoiceEmailScheduleDReportQuery As SqlClient.SqlDataAdapter
        Dim cbAcEInvoiceEmailScheduleDReportQuery As SqlClient.SqlCommandBuilder
        Dim dtAcEInvoiceEmailScheduleM As DataTable
        Dim dtAcEInvoiceEmailScheduleD As DataTable
        Dim dtAcEInvoiceEmailScheduleDReportQuery As DataTable
        Dim drAcEInvoiceEmailScheduleM As DataRow
        Dim drAcEInvoiceEmailScheduleD As DataRow
        Dim drAcEInvoiceEmailScheduleDReportQuery As DataRow

        Try


            ' A WHERE clause that is never true makes Fill load only the column schema and no
            ' rows. NewRow then yields rows typed like the real table, and the command builders
            ' can derive INSERT commands from the same SELECT.
            strSQLForSchemaAndAdapter = "SELECT * FROM AcEInvoiceEmailScheduleM" & " " &
                            "WHERE 1 = 2"

            strSQLForSchemaAndAdapterAcEInvoiceEmailScheduleD = "SELECT * FROM AcEInvoiceEmailScheduleD" & " " &
                          "WHERE 1 = 2"

            strSQLForSchemaAndAdapterAcEInvoiceEmailScheduleDReportQuery = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery" & " " &
                         "WHERE 1 = 2"


            ' All three adapters share this connection. Fill and Update open and close a closed
            ' connection on their own, and the Using block disposes it once the three updates
            ' finish or throw.
            Using con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                daAcEInvoiceEmailScheduleM = New SqlClient.SqlDataAdapter(strSQLForSchemaAndAdapter, con)
                ' The command builder supplies the INSERT command that Update runs for rows in the
                ' Added state. Every row added below is in that state.
                cbAcEInvoiceEmailScheduleM = New SqlClient.SqlCommandBuilder(daAcEInvoiceEmailScheduleM)

                daAcEInvoiceEmailScheduleD = New SqlClient.SqlDataAdapter(strSQLForSchemaAndAdapterAcEInvoiceEmailScheduleD, con)
                cbAcEInvoiceEmailScheduleD = New SqlClient.SqlCommandBuilder(daAcEInvoiceEmailScheduleD)

                daAcEInvoiceEmailScheduleDReportQuery = New SqlClient.SqlDataAdapter(strSQLForSchemaAndAdapterAcEInvoiceEmailScheduleDReportQuery, con)
                cbAcEInvoiceEmailScheduleDReportQuery = New SqlClient.SqlCommandBuilder(daAcEInvoiceEmailScheduleDReportQuery)

                dtAcEInvoiceEmailScheduleM = New DataTable("AcEInvoiceEmailScheduleM")
                daAcEInvoiceEmailScheduleM.Fill(dtAcEInvoiceEmailScheduleM)

                dtAcEInvoiceEmailScheduleD = New DataTable("AcEInvoiceEmailScheduleD")
                daAcEInvoiceEmailScheduleD.Fill(dtAcEInvoiceEmailScheduleD)

                dtAcEInvoiceEmailScheduleDReportQuery = New DataTable("AcEInvoiceEmailScheduleDReportQuery")
                daAcEInvoiceEmailScheduleDReportQuery.Fill(dtAcEInvoiceEmailScheduleDReportQuery)

                'AcEInvoiceEmailScheduleM
                drAcEInvoiceEmailScheduleM = dtAcEInvoiceEmailScheduleM.NewRow
                ' Each header property is copied into the column of the same name. A column name
                ' the table lacks makes the DataRow indexer throw, and the Catch below turns that
                ' into a False result.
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

                dtAcEInvoiceEmailScheduleM.Rows.Add(drAcEInvoiceEmailScheduleM)

                'AcEInvoiceEmailScheduleD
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
                    ' The attachment, the processing and send dates, and EmailMessageFile are
                    ' always written as DBNull, whatever the object holds. A new detail row
                    ' therefore starts with no file and no send timestamps. The sending step fills
                    ' these later.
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

                'AcEInvoiceEmailScheduleDReportQuery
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

                ' The header is inserted first, then the detail rows, then the query rows. The
                ' parent row is written before the rows that carry its id.
                daAcEInvoiceEmailScheduleM.Update(dtAcEInvoiceEmailScheduleM)
                daAcEInvoiceEmailScheduleD.Update(dtAcEInvoiceEmailScheduleD)
                daAcEInvoiceEmailScheduleDReportQuery.Update(dtAcEInvoiceEmailScheduleDReportQuery)
            End Using

            ' Reached only when all three updates complete without throwing.
            Result = True

        Catch ex As Exception
            ' Only the exception message travels back to the caller; the stack trace is dropped.
            paramError = ex.Message
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Builds the report query rows for one schedule detail and appends them to the list passed in.
    ''' The first row holds the report parameters as a SELECT text and as a compressed, serialized
    ''' dataset. Each later row holds one registered data source, the five built-in receipt queries
    ''' first and then any custom ones. The caller passes the schedule header for ids and audit
    ''' fields, and the detail for dates and ItemNo.
    ''' </summary>
    Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of AcEInvoiceEmailScheduleDReportQuery), paramAcEInvoiceEmailScheduleD As AcEInvoiceEmailScheduleD, paramAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM) As Boolean
        Dim Result As Boolean = False

        ' The dataset receives both the parameters table and the data source table. It is
        ' serialized only after every data source has been registered.
        Dim MyDSReport As DataSet = New DataSet("DSReport")
        Dim TB_ReportParams As DataTable = New DataTable(FTableReportParams)
        With TB_ReportParams
            .Columns.Add("FilterString", GetType(String))
            .Columns.Add("DateFrom", GetType(Date))
            .Columns.Add("DateTo", GetType(Date))
            .Columns.Add("IsDuplicatedCopy", GetType(String))
        End With

        ' One parameter row: an empty FilterString, the detail's report date range, and
        ' IsDuplicatedCopy set to "N".
        Dim DR_ReportParams As DataRow = TB_ReportParams.NewRow()
        DR_ReportParams("FilterString") = String.Empty
        DR_ReportParams("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
        DR_ReportParams("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
        DR_ReportParams("IsDuplicatedCopy") = "N"
        TB_ReportParams.Rows.Add(DR_ReportParams)

        Dim SBReportAcRptDetailCashBankQuery As System.Text.StringBuilder = New System.Text.StringBuilder()
        ' Counts columns from 1, so the separator can be left off after the last column.
        Dim recordCount As Integer = 1

        ' The columns were added just above, so this test always passes here. With zero columns,
        ' the builder would stay empty and all three query texts of the first row would be empty.
        If DR_ReportParams.Table.Columns.Count > 0 Then
            'RegisterDataSourceRawParamHeader
            SBReportAcRptDetailCashBankQuery.AppendLine("SELECT ")

            For Each column As DataColumn In DR_ReportParams.Table.Columns
                ' GetType(Date) in VB is DateTime, so DateFrom and DateTo take this branch. They
                ' are formatted as yyyy-MM-dd, which drops any time part. FilterString and
                ' IsDuplicatedCopy take the NVARCHAR(100) branch. The Int32, Decimal and fallback
                ' branches are not reached by the four current columns.
                If column.DataType Is GetType(DateTime) Then
                    SBReportAcRptDetailCashBankQuery.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(DR_ReportParams(column)).ToString("yyyy-MM-dd"))
                ElseIf column.DataType Is GetType(Int32) Then
                    SBReportAcRptDetailCashBankQuery.AppendFormat("CAST('{0}' AS INTEGER)", DR_ReportParams(column).ToString())
                ElseIf column.DataType Is GetType(Decimal) Then
                    SBReportAcRptDetailCashBankQuery.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", DR_ReportParams(column).ToString())
                ElseIf column.DataType Is GetType(String) Then
                    SBReportAcRptDetailCashBankQuery.AppendFormat("CAST('{0}' AS NVARCHAR(100))", DR_ReportParams(column).ToString())
                Else
                    SBReportAcRptDetailCashBankQuery.AppendFormat("'{0}'", DR_ReportParams(column).ToString())
                End If

                SBReportAcRptDetailCashBankQuery.Append(" AS ")
                SBReportAcRptDetailCashBankQuery.Append(column.ColumnName)
                ' With four columns, the counter runs 1 to 4. A comma follows columns 1, 2 and 3,
                ' and column 4 is followed only by a line break and then the FROM line, so no
                ' trailing comma reaches the FROM clause.
                If recordCount < DR_ReportParams.Table.Columns.Count Then SBReportAcRptDetailCashBankQuery.Append(", ")
                SBReportAcRptDetailCashBankQuery.AppendLine("")
                recordCount += 1
            Next

            SBReportAcRptDetailCashBankQuery.AppendLine("FROM AcUtilDual")
        End If

        ' Filled by RegisterReportDataSource and read back column by column further down to make
        ' one query row per registered source.
        Dim TB_ReportDataSource As DataTable = New DataTable(FTableReportDataSource)
        With TB_ReportDataSource
            .Columns.Add("ItemNo", GetType(Int32))
            .Columns.Add("DataSourceName", GetType(String))
            .Columns.Add("DataSourceQuery", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("AsAtDate", GetType(DateTime))
            .Columns.Add("DataSourceQueryFullBind", GetType(String))
            .Columns.Add("DataSourceQueryRaw", GetType(String))
        End With

        ' Each data source name pairs with a default stored procedure. The sending step checks the
        ' row count of the source named MasterData to decide whether the report has data.
        Dim MasterDataQueryName As String = "MasterData"
        Dim MasterDataStoredProcName As String = "pfims71420AcCusReceiptM"
        Dim DetailDataQueryName As String = "DetailData"
        Dim DetailDataStoredProcName As String = "pfims71420AcCusReceiptD"
        Dim PaymentDataQueryName As String = "PaymentData"
        Dim PaymentDataStoredProcName As String = "pfims71420AcCusReceiptPayment"
        Dim GSTSummaryDataQueryName As String = "GSTSummaryData"
        Dim GSTSummaryDataStoredProcName As String = "pfims71420AcCusReceiptMGSTSummary"
        Dim CreditNoteAdjustmentDataQueryName As String = "CreditNoteAdjustmentData"
        Dim CreditNoteAdjustmentDataStoredProcName As String = "pfims71420AcCusReceiptCreditNoteAdjustmentDetail"

        ' Read per company. When it is off, the default procedure names above are used unchanged
        ' and no custom data sources are added.
        Dim IsEnableReportCustomQuery As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(AcCompanyID, myDBConnection)

        If IsEnableReportCustomQuery Then
            ' Each lookup receives the report object, the data source name and the default
            ' procedure name. Whatever it returns replaces the default for that data source.
            MasterDataStoredProcName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, MasterDataQueryName, MasterDataStoredProcName, myDBConnection)
            DetailDataStoredProcName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DetailDataQueryName, DetailDataStoredProcName, myDBConnection)
            PaymentDataStoredProcName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, PaymentDataQueryName, PaymentDataStoredProcName, myDBConnection)
            GSTSummaryDataStoredProcName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, GSTSummaryDataQueryName, GSTSummaryDataStoredProcName, myDBConnection)
            CreditNoteAdjustmentDataStoredProcName = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, CreditNoteAdjustmentDataQueryName, CreditNoteAdjustmentDataStoredProcName, myDBConnection)
        End If

        ' The same document number is bound to both ends of the BETWEEN. The filter therefore
        ' covers the single AcCusReceiptMID equal to the schedule's DocumentNumber.
        Dim CriteriaDocCashBank As SymeTra = New SymeTra("AcCusReceiptMID BETWEEN @DocumentNo#s AND @DocumentNo#s")
        CriteriaDocCashBank.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)
        Dim FilterCriteriaDocCashBank As String = CriteriaDocCashBank.GenerateScript(False)

        ' Fixed at False, so every command below takes the Else branch and sends "N". Both
        ' branches pass an empty location filter and differ only in that flag.
        Dim IsShowAccessibleLocation As Boolean = False

        ' The five built-in commands share this parameter list. The document filter is marked as
        ' applied, and the customer filter is marked as not applied. Only the credit note
        ' adjustment command adds an extra IsShowPaymentHistoryDetails argument, set to "N".
        Dim MasterDataCommand As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", MasterDataStoredProcName))
        MasterDataCommand.SetParameter("FilterCriteria", FilterCriteriaDocCashBank, True)
        MasterDataCommand.SetParameter("IsFiltered", "Y", True)
        MasterDataCommand.SetParameter("CustomerFilter", String.Empty, True)
        MasterDataCommand.SetParameter("CustomerIsFiltered", "N", True)
        If IsShowAccessibleLocation Then
            MasterDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            MasterDataCommand.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            MasterDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            MasterDataCommand.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        MasterDataCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        MasterDataCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        MasterDataCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim DetailDataCommand As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", DetailDataStoredProcName))
        DetailDataCommand.SetParameter("FilterCriteria", FilterCriteriaDocCashBank, True)
        DetailDataCommand.SetParameter("IsFiltered", "Y", True)
        DetailDataCommand.SetParameter("CustomerFilter", String.Empty, True)
        DetailDataCommand.SetParameter("CustomerIsFiltered", "N", True)
        If IsShowAccessibleLocation Then
            DetailDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            DetailDataCommand.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            DetailDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            DetailDataCommand.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        DetailDataCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        DetailDataCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        DetailDataCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim PaymentDataCommand As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", PaymentDataStoredProcName))
        PaymentDataCommand.SetParameter("FilterCriteria", FilterCriteriaDocCashBank, True)
        PaymentDataCommand.SetParameter("IsFiltered", "Y", True)
        PaymentDataCommand.SetParameter("CustomerFilter", String.Empty, True)
        PaymentDataCommand.SetParameter("CustomerIsFiltered", "N", True)
        If IsShowAccessibleLocation Then
            PaymentDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            PaymentDataCommand.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            PaymentDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            PaymentDataCommand.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        PaymentDataCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        PaymentDataCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        PaymentDataCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim GSTSummaryCommand As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", GSTSummaryDataStoredProcName))
        GSTSummaryCommand.SetParameter("FilterCriteria", FilterCriteriaDocCashBank, True)
        GSTSummaryCommand.SetParameter("IsFiltered", "Y", True)
        GSTSummaryCommand.SetParameter("CustomerFilter", String.Empty, True)
        GSTSummaryCommand.SetParameter("CustomerIsFiltered", "N", True)
        If IsShowAccessibleLocation Then
            GSTSummaryCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            GSTSummaryCommand.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            GSTSummaryCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            GSTSummaryCommand.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        GSTSummaryCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        GSTSummaryCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        GSTSummaryCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim CreditNoteAdjustmentDataCommand As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s,@IsShowPaymentHistoryDetails#s ", CreditNoteAdjustmentDataStoredProcName))
        CreditNoteAdjustmentDataCommand.SetParameter("FilterCriteria", FilterCriteriaDocCashBank, True)
        CreditNoteAdjustmentDataCommand.SetParameter("IsFiltered", "Y", True)
        CreditNoteAdjustmentDataCommand.SetParameter("CustomerFilter", String.Empty, True)
        CreditNoteAdjustmentDataCommand.SetParameter("CustomerIsFiltered", "N", True)
        If IsShowAccessibleLocation Then
            CreditNoteAdjustmentDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            CreditNoteAdjustmentDataCommand.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            CreditNoteAdjustmentDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            CreditNoteAdjustmentDataCommand.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        CreditNoteAdjustmentDataCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        CreditNoteAdjustmentDataCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        CreditNoteAdjustmentDataCommand.SetParameter("AcCompanyID", AcCompanyID, True)
        CreditNoteAdjustmentDataCommand.SetParameter("IsShowPaymentHistoryDetails", "N", True)

        ' Registers the built-in sources with ItemNo 1 to 5 and three forms of each command text.
        ' Report_DateTo supplies both of the last two date arguments. Report_DateFrom and
        ' Report_DateTo must hold values here, because .Value is read on them.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(TB_ReportDataSource, 1, MasterDataQueryName, MasterDataCommand.GenerateScriptWithoutDateBinding(), MasterDataCommand.GenerateScript(False), MasterDataCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(TB_ReportDataSource, 2, DetailDataQueryName, DetailDataCommand.GenerateScriptWithoutDateBinding(), DetailDataCommand.GenerateScript(False), DetailDataCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(TB_ReportDataSource, 3, PaymentDataQueryName, PaymentDataCommand.GenerateScriptWithoutDateBinding(), PaymentDataCommand.GenerateScript(False), PaymentDataCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(TB_ReportDataSource, 4, GSTSummaryDataQueryName, GSTSummaryCommand.GenerateScriptWithoutDateBinding(), GSTSummaryCommand.GenerateScript(False), GSTSummaryCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(TB_ReportDataSource, 5, CreditNoteAdjustmentDataQueryName, CreditNoteAdjustmentDataCommand.GenerateScriptWithoutDateBinding(), CreditNoteAdjustmentDataCommand.GenerateScript(False), CreditNoteAdjustmentDataCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)


        ' Each configured custom row supplies its own ItemNo, the procedure to run and the data
        ' source name. The procedure gets the same arguments as the built-in ones, without
        ' IsShowPaymentHistoryDetails.
        If IsEnableReportCustomQuery Then
            Dim dtCustomDataSource As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)
            For Each drCustomDataSource As DataRow In dtCustomDataSource.Rows
                Dim itemNo As Integer = Convert.ToInt32(drCustomDataSource("ItemNo"))
                Dim customQueryName As String = drCustomDataSource("CustomQueryName").ToString()
                Dim dataSourceName As String = drCustomDataSource("DataSourceName").ToString()

                Dim CustomDataSourceCommand As SymeTra = New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", customQueryName))
                With CustomDataSourceCommand
                    .SetParameter("FilterCriteria", FilterCriteriaDocCashBank, True)
                    .SetParameter("IsFiltered", "Y", True)
                    .SetParameter("CustomerFilter", String.Empty, True)
                    .SetParameter("CustomerIsFiltered", "N", True)
                    If IsShowAccessibleLocation Then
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

                SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(TB_ReportDataSource, itemNo, dataSourceName, CustomDataSourceCommand.GenerateScriptWithoutDateBinding(), CustomDataSourceCommand.GenerateScript(False), CustomDataSourceCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
            Next
        End If

        ' Added after all registrations, so the serialized copy includes the custom sources.
        MyDSReport.Tables.Add(TB_ReportParams)
        MyDSReport.Tables.Add(TB_ReportDataSource)

        Dim vw_ReportArr_To_Xml As SerializeReportDataset = New SerializeReportDataset()
        vw_ReportArr_To_Xml.DsReport = MyDSReport

        'AcEInvoiceEmailScheduleDReportQuery

        Dim cashBankReportQueryQuery As New AcEInvoiceEmailScheduleDReportQuery()
        Dim RecordCountAcEInvoiceEmailScheduleDReportQuery As Integer = 1

        With cashBankReportQueryQuery
            .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString()
            .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
            .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
            ' The parameters row always takes display sequence 1. The counter then keeps rising
            ' for each data source row.
            .ItemDisplaySeq = RecordCountAcEInvoiceEmailScheduleDReportQuery
            .DataSourceName = FTableReportParams
            .DataSourceQuery = SBReportAcRptDetailCashBankQuery.ToString()
            .DataSourceQueryPartialBinded = SBReportAcRptDetailCashBankQuery.ToString()
            .DataSourceQueryRaw = SBReportAcRptDetailCashBankQuery.ToString()
            ' The dataset wrapper is XML-serialized, encoded as UTF-8 bytes and compressed. Only
            ' this first row carries a DataSourceObject; the per-source rows below leave it unset.
            .DataSourceObject = SmartLib.Compress(System.Text.Encoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(Of SerializeReportDataset)(vw_ReportArr_To_Xml)))
            .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
            .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
            .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
            .Stamp = 0
        End With

        paramAcEInvoiceEmailScheduleDReportQueryList.Add(cashBankReportQueryQuery)

        Dim detailDataReportQueryList As New List(Of AcEInvoiceEmailScheduleDReportQuery)
        ' Display sequences continue from the parameters row and follow the row order of the data
        ' source table. With the five built-in sources they run 2 to 6, and two custom sources
        ' would take 7 and 8. Every row reuses the detail's ItemNo.
        For Each drReportDataSource As DataRow In TB_ReportDataSource.Rows
            Dim itemNo As Integer = Convert.ToInt32(drReportDataSource("ItemNo"))
            Dim dataSourceName As String = drReportDataSource("DataSourceName").ToString()
            Dim partialBindedQuery As String = drReportDataSource("DataSourceQuery").ToString()
            Dim fullBindedQuery As String = drReportDataSource("DataSourceQueryFullBind").ToString()
            Dim rawQuery As String = drReportDataSource("DataSourceQueryRaw").ToString()

            RecordCountAcEInvoiceEmailScheduleDReportQuery = RecordCountAcEInvoiceEmailScheduleDReportQuery + 1

            Dim cashBankReportQueryQueryDetailData As New AcEInvoiceEmailScheduleDReportQuery()
            With cashBankReportQueryQueryDetailData
                .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString()
                .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
                .ItemDisplaySeq = RecordCountAcEInvoiceEmailScheduleDReportQuery
                .DataSourceName = dataSourceName
                ' The fully bound text goes into DataSourceQuery, and the text from the table's
                ' DataSourceQuery column goes into DataSourceQueryPartialBinded. Keep this
                ' crossover in mind when changing either side.
                .DataSourceQuery = fullBindedQuery
                .DataSourceQueryPartialBinded = partialBindedQuery
                .DataSourceQueryRaw = rawQuery
                .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
                .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
                .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
                .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
                .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
                .Stamp = 0
            End With

            detailDataReportQueryList.Add(cashBankReportQueryQueryDetailData)

        Next

        ' Appended after the parameters row, so the list order matches ItemDisplaySeq.
        paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(detailDataReportQueryList)

        Return Result
    End Function

    ''' <summary>
    ''' Sends each pending scheduled email for this task, document type, project and company, and
    ''' records the outcome on its detail row. A failure on one schedule is logged and stored as
    ''' FAILED, with the retry count raised, and the loop goes on. A failure outside the inner
    ''' handler ends the run and marks SyncStatus as Failed.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail() As Boolean
        Dim Result As Boolean

        Dim dtEmailSchedule As New DataTable
        ' This connection is opened once and reused by every statement in the loop. The Finally
        ' block closes it however the method ends.
        Dim myConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            myConnection.Open()

            ' The procedure receives the current time as ScheduleDateTime, together with the
            ' filters that scope the pending rows. Every command in this method allows 600
            ' seconds.
            Dim SQLSelect As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using daFinUpdate As New SqlClient.SqlDataAdapter(SQLSelect, myConnection)
                daFinUpdate.SelectCommand.CommandType = CommandType.Text
                daFinUpdate.SelectCommand.CommandTimeout = 600
                daFinUpdate.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
                daFinUpdate.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                daFinUpdate.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString())
                daFinUpdate.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                daFinUpdate.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)

                daFinUpdate.Fill(dtEmailSchedule)
            End Using

            Dim RowCount As Integer = 0
            Dim RowTotal As Integer = dtEmailSchedule.Rows.Count

            ' The bar's maximum becomes the number of pending rows. For example, 8 schedules give
            ' a maximum of 8, and the bar moves one step per schedule.
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = RowTotal

            For Each drEmailSchedule As DataRow In dtEmailSchedule.Rows
                Dim AcCompanyID As String = drEmailSchedule("AcCompanyID").ToString()
                Dim AcEInvoiceEmailScheduleMID As String = drEmailSchedule("AcEInvoiceEmailScheduleMID").ToString()
                Dim ScheduleDateTime As DateTime = Convert.ToDateTime(drEmailSchedule("ScheduleDateTime"))
                Dim ReportTitle As String = drEmailSchedule("ReportTitle").ToString()
                Dim AcBDocNo As String = drEmailSchedule("DocumentNumber").ToString()
                Dim DocumentType As String = drEmailSchedule("DocumentType").ToString()
                ' Only the exact text "Y" turns this on. "N", an empty value or any other text
                ' gives False.
                Dim EnableEmailSendWithEmptyData As Boolean = IIf(drEmailSchedule("EnableEmailSendWithEmptyData").ToString() = "Y", True, False)

                Dim IsHasData As Boolean = False

                ' Captured before any work, so both outcomes record the same start moment as
                ' EmailProcessDateTime and EmailSendStartDate.
                Dim EmailProcessStartDateTime As DateTime = Now
                RowCount += 1

                lblProgress.Text = String.Format("Sending scheduled email: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", AcEInvoiceEmailScheduleMID, ScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), ReportTitle, RowCount.ToString(), RowTotal.ToString())
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                ' Lets the window repaint the label and progress bar, since this loop runs without
                ' yielding.
                Application.DoEvents()

                ' The helper is built from the whole schedule row outside the inner Try. An
                ' exception here goes to the outer handler, which skips all remaining schedules
                ' and writes no FAILED state for this one.
                Dim EmailHelper As New SmartEInvoiceEmailScheduleManager(drEmailSchedule)

                Try

                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", AcBDocNo, DocumentType))

                    'Assign email data sources
                    DoAddLog("  Preparing email data sources...[1/9]")
                    ' Data sources are fetched by schedule id and ItemNo, the same pair written on
                    ' the report query rows at generation time.
                    Dim SQLSelectEmailDataSource As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim dtEmailReportDataSource As New DataTable
                    Using daFinUpdate As New SqlClient.SqlDataAdapter(SQLSelectEmailDataSource, myConnection)
                        daFinUpdate.SelectCommand.CommandType = CommandType.Text
                        daFinUpdate.SelectCommand.CommandTimeout = 600
                        daFinUpdate.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", EmailHelper.EmailHeader.AcEInvoiceEmailScheduleMID)
                        daFinUpdate.SelectCommand.Parameters.AddWithValue("ItemNo", EmailHelper.EmailHeader.ItemNo)
                        daFinUpdate.SelectCommand.Parameters.AddWithValue("AcCompanyID", EmailHelper.EmailHeader.AcCompanyID)
                        daFinUpdate.Fill(dtEmailReportDataSource)
                    End Using

                    EmailHelper.DoAddEmailReportDataSources(dtEmailReportDataSource)

                    'Preparing report dataset (Company Profile)
                    DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")
                    Dim SQLSelectCompanyProfile As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim dtCompanyProfile As New DataTable
                    Using daFinUpdate As New SqlClient.SqlDataAdapter(SQLSelectCompanyProfile, myConnection)
                        daFinUpdate.SelectCommand.CommandType = CommandType.Text
                        daFinUpdate.SelectCommand.CommandTimeout = 600
                        daFinUpdate.SelectCommand.Parameters.AddWithValue("AcCompanyID", EmailHelper.EmailHeader.AcCompanyID)
                        daFinUpdate.Fill(dtCompanyProfile)
                    End Using

                    'Preparing report dataset (User Profile)
                    DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
                    Dim SQLSelectUserProfile As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim dtUserProfile As New DataTable
                    Using daFinUpdate As New SqlClient.SqlDataAdapter(SQLSelectUserProfile, myConnection)
                        daFinUpdate.SelectCommand.CommandType = CommandType.Text
                        daFinUpdate.SelectCommand.CommandTimeout = 600
                        daFinUpdate.SelectCommand.Parameters.AddWithValue("AcUserID", EmailHelper.EmailHeader.AcUserID)
                        daFinUpdate.Fill(dtUserProfile)
                    End Using


                    ' The company and user profile tables are added under fixed names before the
                    ' report parameters and data sources.
                    EmailHelper.DoAddReportData_CompanyProfile(dtCompanyProfile, "Company Profile")
                    EmailHelper.DoAddReportData_UserProfile(dtUserProfile, "User Profile")

                    'AddReportDataParam
                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
                    EmailHelper.DoAddReportData_ReportParams()

                    'AddReportDataReportDataSource

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")

                    For Each EmailReportDataSource As SmartEInvoiceEmailScheduleReportDataSource In EmailHelper.EmailReportDataSource
                        ' The parameters source is skipped here. Every other source's stored text
                        ' is run as a plain SQL command on the open connection, with no parameters
                        ' added.
                        If Not EmailReportDataSource.DataSourceName.Equals("ReportParams") Then
                            Dim Dr_ReportData As DataTable = New DataTable()
                            Dim DataCommand As String = EmailReportDataSource.DataSourceQuery
                            Using daFinUpdate As New SqlClient.SqlDataAdapter(DataCommand, myConnection)
                                daFinUpdate.SelectCommand.CommandType = CommandType.Text
                                daFinUpdate.SelectCommand.CommandTimeout = 600
                                daFinUpdate.Fill(Dr_ReportData)
                            End Using

                            ' Only the MasterData source decides IsHasData. An empty MasterData
                            ' counts as no data, even when DetailData or the other sources return
                            ' rows.
                            If EmailReportDataSource.DataSourceName.Equals("MasterData") Then
                                If Dr_ReportData.Rows.Count > 0 Then
                                    IsHasData = True
                                End If
                            End If

                            EmailHelper.DoAddReportData(Dr_ReportData, EmailReportDataSource.DataSourceName)

                        End If
                    Next

                    'Report_Build
                    DoAddLog("  Preparing report...[6/9]")
                    EmailHelper.DoReport_Build()

                    'Report_SendEmail
                    DoAddLog("  Sending email...[7/9]")
                    ' Both flags are passed on, and the helper decides whether a message actually
                    ' goes out.
                    EmailHelper.DoReport_SendEmail(EnableEmailSendWithEmptyData, IsHasData)


                    'UpdateRecordState
                    DoAddLog("  Saving record state...[8/9]")
                    ' The detail row is reloaded by schedule id and ItemNo. The command builder
                    ' lets Update write the changes back. Only the first matching row is changed,
                    ' and nothing is written when no row matches.
                    Dim dtAcEInvoiceEmailScheduleD As New DataTable
                    Dim SQLSelectAcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using daFinUpdate As New SqlClient.SqlDataAdapter(SQLSelectAcEInvoiceEmailScheduleD, myConnection)
                        daFinUpdate.SelectCommand.CommandType = CommandType.Text
                        daFinUpdate.SelectCommand.CommandTimeout = 600
                        daFinUpdate.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", EmailHelper.EmailHeader.AcEInvoiceEmailScheduleMID)
                        daFinUpdate.SelectCommand.Parameters.AddWithValue("ItemNo", EmailHelper.EmailHeader.ItemNo)

                        Dim cb As New SqlClient.SqlCommandBuilder(daFinUpdate)
                        daFinUpdate.Fill(dtAcEInvoiceEmailScheduleD)

                        If dtAcEInvoiceEmailScheduleD.Rows.Count > 0 Then
                            Dim drAcEInvoiceEmailScheduleD As DataRow = dtAcEInvoiceEmailScheduleD.Rows(0)
                            If EmailHelper.EmailHeader.FileNameAttachment IsNot Nothing Then
                                ' Names longer than 100 characters are cut to their first 100. A
                                ' 130-character name keeps characters 1 to 100. A Nothing name
                                ' leaves the stored column as it was.
                                If EmailHelper.EmailHeader.FileNameAttachment.Length > 100 Then
                                    drAcEInvoiceEmailScheduleD("FileNameAttachment") = EmailHelper.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    drAcEInvoiceEmailScheduleD("FileNameAttachment") = EmailHelper.EmailHeader.FileNameAttachment
                                End If
                            End If
                            drAcEInvoiceEmailScheduleD("EmailSubject") = EmailHelper.EmailHeader.EmailSubject
                            drAcEInvoiceEmailScheduleD("EmailMessageBodyMode") = EmailHelper.EmailHeader.EmailMessageBodyMode
                            drAcEInvoiceEmailScheduleD("EmailMessageBodyPlainText") = EmailHelper.EmailHeader.EmailMessageBodyPlainText
                            drAcEInvoiceEmailScheduleD("EmailMessageBodyHTML") = EmailHelper.EmailHeader.EmailMessageBodyHTML
                            ' SUCCESS is stored even when no email went out because the data was
                            ' empty; only EmailProcessLog tells those cases apart.
                            drAcEInvoiceEmailScheduleD("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString()
                            drAcEInvoiceEmailScheduleD("EmailProcessBy") = FProcessBy
                            If SyncTriggerMethod = SyncTriggerMethodEnum.AutoSync Then
                                drAcEInvoiceEmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString()
                            Else
                                drAcEInvoiceEmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString()
                            End If

                            drAcEInvoiceEmailScheduleD("EmailProcessDate") = EmailProcessStartDateTime.Date
                            drAcEInvoiceEmailScheduleD("EmailProcessDateTime") = EmailProcessStartDateTime
                            drAcEInvoiceEmailScheduleD("EmailSendStartDate") = EmailProcessStartDateTime
                            drAcEInvoiceEmailScheduleD("EmailSendEndDate") = Now

                            ' With sending on empty data enabled, the log always says sent. When
                            ' it is disabled, MasterData rows give "sent", and no rows give the
                            ' empty-data message.
                            If EnableEmailSendWithEmptyData Then
                                drAcEInvoiceEmailScheduleD("EmailProcessLog") = "Email sent successfully."
                            Else
                                If IsHasData Then
                                    drAcEInvoiceEmailScheduleD("EmailProcessLog") = "Email sent successfully."
                                Else
                                    drAcEInvoiceEmailScheduleD("EmailProcessLog") = "No email sent due to empty data."
                                End If
                            End If
                            ' A successful pass resets the retry count to 0 and records the
                            ' helper's FileBatchID as the batch id.
                            drAcEInvoiceEmailScheduleD("EmailRetrySendCount") = 0
                            drAcEInvoiceEmailScheduleD("AcEmailBatchID") = EmailHelper.EmailHeader.FileBatchID
                            daFinUpdate.Update(dtAcEInvoiceEmailScheduleD)
                        End If
                    End Using

                    'ProcessCompeleted
                    DoAddLog("  Process completed.[9/9]")

                Catch ex As Exception
                    ' The message goes to the task log and to SyncErrorLog. The same detail row is
                    ' then updated with FAILED, and the loop moves on to the next schedule. An
                    ' exception raised inside this handler reaches the outer handler and ends the
                    ' loop.
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)

                    'UpdateRecordState
                    Dim dtAcEInvoiceEmailScheduleD As New DataTable
                    Dim SQLSelectAcEInvoiceEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using daFinUpdate As New SqlClient.SqlDataAdapter(SQLSelectAcEInvoiceEmailScheduleD, myConnection)
                        daFinUpdate.SelectCommand.CommandType = CommandType.Text
                        daFinUpdate.SelectCommand.CommandTimeout = 600
                        daFinUpdate.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", EmailHelper.EmailHeader.AcEInvoiceEmailScheduleMID)
                        daFinUpdate.SelectCommand.Parameters.AddWithValue("ItemNo", EmailHelper.EmailHeader.ItemNo)

                        Dim cb As New SqlClient.SqlCommandBuilder(daFinUpdate)
                        daFinUpdate.Fill(dtAcEInvoiceEmailScheduleD)

                        If dtAcEInvoiceEmailScheduleD.Rows.Count > 0 Then
                            Dim drAcEInvoiceEmailScheduleD As DataRow = dtAcEInvoiceEmailScheduleD.Rows(0)
                            If EmailHelper.EmailHeader.FileNameAttachment IsNot Nothing Then
                                If EmailHelper.EmailHeader.FileNameAttachment.Length > 100 Then
                                    drAcEInvoiceEmailScheduleD("FileNameAttachment") = EmailHelper.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    drAcEInvoiceEmailScheduleD("FileNameAttachment") = EmailHelper.EmailHeader.FileNameAttachment
                                End If
                            End If
                            drAcEInvoiceEmailScheduleD("EmailSubject") = EmailHelper.EmailHeader.EmailSubject
                            drAcEInvoiceEmailScheduleD("EmailMessageBodyMode") = EmailHelper.EmailHeader.EmailMessageBodyMode
                            drAcEInvoiceEmailScheduleD("EmailMessageBodyPlainText") = EmailHelper.EmailHeader.EmailMessageBodyPlainText
                            drAcEInvoiceEmailScheduleD("EmailMessageBodyHTML") = EmailHelper.EmailHeader.EmailMessageBodyHTML
                            drAcEInvoiceEmailScheduleD("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString()
                            drAcEInvoiceEmailScheduleD("EmailProcessBy") = FProcessBy
                            If SyncTriggerMethod = SyncTriggerMethodEnum.AutoSync Then
                                drAcEInvoiceEmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString()
                            Else
                                drAcEInvoiceEmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString()
                            End If

                            drAcEInvoiceEmailScheduleD("EmailProcessDate") = EmailProcessStartDateTime.Date
                            drAcEInvoiceEmailScheduleD("EmailProcessDateTime") = EmailProcessStartDateTime
                            drAcEInvoiceEmailScheduleD("EmailSendStartDate") = EmailProcessStartDateTime
                            drAcEInvoiceEmailScheduleD("EmailSendEndDate") = Now
                            drAcEInvoiceEmailScheduleD("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                            ' Raises the stored retry count by one, so a row holding 2 ends with
                            ' 3.
                            drAcEInvoiceEmailScheduleD("EmailRetrySendCount") = Convert.ToInt32(drAcEInvoiceEmailScheduleD("EmailRetrySendCount")) + 1
                            drAcEInvoiceEmailScheduleD("AcEmailBatchID") = EmailHelper.EmailHeader.FileBatchID
                            daFinUpdate.Update(dtAcEInvoiceEmailScheduleD)
                        End If
                    End Using
                End Try
            Next

        Catch ex As Exception
            ' Reached when fetching the pending list fails, when a helper cannot be built, or when
            ' the failure handler itself throws. The schedules still unprocessed are left
            ' untouched.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Runs on every path, and the label returns to "-" after success or failure.
            myConnection.Close()

            lblProgress.Text = "-"
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Calls the base implementation directly, which the override below would otherwise replace.
    ''' </summary>
    Private Sub DoSyncByPass()
        MyBase.DoSyncData()
    End Sub

    ''' <summary>
    ''' Generates schedule records for every document of every active task, then sends pending
    ''' emails. The base sync runs first. An error while generating stops the remaining tasks, sets
    ''' SyncStatus to Failed and writes one task log entry. Schedules saved before the error stay in
    ''' the database. Sending runs afterwards in both cases.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        DoSyncByPass()

        FmyConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            ' A failed open is only recorded. Execution continues to the task query, whose own
            ' failure then lands in the handler further down.
            FmyConnection.Open()
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
        End Try

        ' These values feed only the AddToTaskLog call in the failure handler, and LogStartDate
        ' marks the start of the measured span.
        Dim LogDateNow As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim LogSerialNo As Integer = 1
        Dim logBool1 As Boolean = False
        Dim logStr1 As String = String.Empty
        Dim LogStartDate As DateTime = Now
        Dim LogEndDate As DateTime = Now
        Dim logStr2 As String = String.Empty 'AcCash
        Dim logStr3 As String = String.Empty 'AcObject
        Dim logTotalCount As Integer = 0
        Dim intC As Integer = 0

        pbarMaster.Properties.Maximum = 0
        pbarMaster.Position = 0

        Dim myEinvoiceWebApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try

            ' Selects the email tasks for this task id, document type and company. The value from
            ' GetLastSyncDateByType is passed as LastSyncDate.
            Dim cmdC As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")
            cmdC.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString(), True)
            cmdC.SetParameter("DocumentType", FDocumentType, True)
            cmdC.SetParameter("AcCompanyID", AcCompanyID, True)
            cmdC.SetParameter("LastSyncDate", GetLastSyncDateByType())
            Dim dtC As DataTable = cmdC.ExecuteDataTable(FmyConnection)

            logTotalCount = dtC.Rows.Count

            For Each dr1 As DataRow In dtC.Rows

                intC = intC + 1
                Dim AcEInvoiceEmailMID As String = dr1("AcEInvoiceEmailMID").ToString()
                ' This local takes its value from the task row and shadows the member of the same
                ' name. That is why the document query below writes Me.AcEInvoiceTaskMID to get
                ' the member.
                Dim AcEInvoiceTaskMID As String = dr1("AcEInvoiceTaskMID").ToString()
                Dim AcEInvoiceProjectMID As String = Me.AcEInvoiceProjectMID
                Dim AcCompanyEmailSettingID As String = dr1("AcCompanyEmailSettingID").ToString()
                Dim AcCompanyEmailMessageID As String = dr1("AcCompanyEmailMessageID").ToString()
                ' Reset to empty for each task and then set per document from the buyer's
                ' EInvoiceRegEmail_Buyer column. CC and BCC come from the task row and stay the
                ' same for all its documents.
                Dim Email_TO As String = String.Empty
                Dim Email_CC As String = dr1("Email_CC").ToString()
                Dim Email_BCC As String = dr1("Email_BCC").ToString()
                Dim AcObjectID As String = dr1("AcObjectID").ToString()
                Dim AcReportFormatID As String = dr1("AcReportFormatID").ToString()
                Dim ReportTitle As String = dr1("ReportTitle").ToString()
                ' The schedule range is today's date at midnight. CreateDate, taken from Now, also
                ' serves as EditDate on every row built for this task.
                Dim ScheduleDateFrom As Date = Today
                Dim ScheduleDateTo As Date = Today
                Dim AcUserID As String = dr1("AcUserID").ToString()
                Dim sUser As String = FProcessBy
                Dim CreateDate As Date = Now
                Dim EmailSubject As String = dr1("EmailSubject").ToString()
                Dim EmailMessageBodyMode As String = dr1("EmailMessageBodyMode").ToString()
                Dim EmailMessageBodyPlainText As String = dr1("EmailMessageBodyPlainText").ToString()
                Dim EmailMessageBodyHTML As String = dr1("EmailMessageBodyHTML").ToString()

                lblProgress.Text = String.Format("Process activate tasks:  {0}...[{1}/{2}]", AcEInvoiceTaskMID, intC.ToString(), logTotalCount.ToString())
                DoAddLog(lblProgress.Text)

                'Task Detail
                Dim cmdCC As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t")
                cmdCC.SetParameter("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString(), True)
                cmdCC.SetParameter("DocumentType", FDocumentType, True)
                cmdCC.SetParameter("AcEInvoiceEmailMID", AcEInvoiceEmailMID, True)
                cmdCC.SetParameter("AcCompanyID", AcCompanyID, True)
                cmdCC.SetParameter("LastSyncDate", GetLastSyncDateByType())
                Dim dt As DataTable = cmdCC.ExecuteDataTable(FmyConnection)
                Dim intProgress As Integer = 0
                Dim intTotal As Integer = dt.Rows.Count

                ' The progress bar is resized for each task, so it tracks documents within the
                ' current task rather than the overall run.
                pbarMaster.Properties.Maximum = intTotal
                pbarMaster.Position = 0
                Application.DoEvents()

                For Each dr As DataRow In dt.Rows

                    intProgress = intProgress + 1
                    Dim DocumentSource As String = dr("DocumentSource").ToString()
                    Dim DocumentType As String = dr("DocumentType").ToString()
                    Dim DocumentNumber As String = dr("DocumentNumber").ToString()
                    Dim AcLocationID As String = dr("AcLocationID").ToString()
                    Dim DocumentDate As Date = Convert.ToDateTime(dr("DocumentDate"))
                    Dim DocumentCardID As String = dr("DocumentCardID").ToString()
                    Dim ReferenceNumber As String = dr("ReferenceNumber").ToString()
                    Email_TO = dr("EInvoiceRegEmail_Buyer").ToString()

                    lblProgress.Text = String.Format("  Generate scheduled email for Document: {0}...[{1}/{2}]", DocumentNumber, intProgress.ToString(), intTotal.ToString())
                    DoAddLog(lblProgress.Text)

                    pbarMaster.Position += 1
                    Application.DoEvents()

                    ' A new header is built for each document under a fresh GUID. IsActive is "Y"
                    ' and Stamp is 0, and the ids and email settings come from the current task
                    ' row.
                    Dim ScheduleEmail As New AcEInvoiceEmailScheduleM
                    With ScheduleEmail
                        .AcEInvoiceEmailScheduleMID = Guid.NewGuid().ToString
                        ' The schedule keeps the task's AcEInvoiceEmailMID read above, which also
                        ' selects the task's documents.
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
                        .CreateBy = sUser
                        .CreateDate = CreateDate
                        .EditBy = sUser
                        .EditDate = CreateDate
                        .Stamp = 0
                    End With

                    Dim ScheduleEmailDList As New List(Of AcEInvoiceEmailScheduleD)
                    Dim ScheduleEmailD As New AcEInvoiceEmailScheduleD
                    ' The folder sits under the application startup path and ends with the report
                    ' object id. It is created when missing, before the detail row is built.
                    Dim ScheduleEmailRPTDir As String = String.Format("{0}\Email\Schedule\EInvoice\{1}", Application.StartupPath(), FReportObjectID)

                    Dim MyScheduleEmailDFileExtension As String = ".pdf"
                    Dim MyScheduleEmailDFileNameWithoutExtension As String = String.Empty
                    ' The report title passes through DoFileNameAutoCorrection and gets ".pdf"
                    ' appended. That result becomes the detail's FileNameAttachment.
                    MyScheduleEmailDFileNameWithoutExtension = SmartLib.DoFileNameAutoCorrection(ReportTitle)
                    Dim MyScheduleEmailDFilePath As String = String.Format("{0}\{1}{2}", ScheduleEmailRPTDir, MyScheduleEmailDFileNameWithoutExtension, MyScheduleEmailDFileExtension)

                    If Not System.IO.Directory.Exists(ScheduleEmailRPTDir) Then
                        System.IO.Directory.CreateDirectory(ScheduleEmailRPTDir)
                    End If

                    With ScheduleEmailD
                        .AcEInvoiceEmailScheduleDID = Guid.NewGuid().ToString
                        .AcEInvoiceEmailScheduleMID = ScheduleEmail.AcEInvoiceEmailScheduleMID
                        ' Each schedule gets a single detail with ItemNo 1. The report query rows
                        ' and the later lookups at send time rely on this same ItemNo.
                        .ItemNo = 1
                        .ItemDisplaySeq = 1
                        .AcCompanyID = ScheduleEmail.AcCompanyID
                        ' ScheduleDate and ScheduleDateTime both take ScheduleDateFrom, which is
                        ' today at midnight. That moment is at or before the Now that
                        ' DoSendScheduledEInvoiceEmail later passes to the pending query.
                        .ScheduleDate = ScheduleEmail.ScheduleDateFrom
                        .ScheduleDateTime = ScheduleEmail.ScheduleDateFrom
                        ' All three report dates equal the document date, so the report filters
                        ' cover a one-day range.
                        .Report_AsAtDate = DocumentDate
                        .Report_DateFrom = DocumentDate
                        .Report_DateTo = DocumentDate
                        .FileAttachment = Nothing
                        .FileNameAttachment = String.Format("{0}{1}", MyScheduleEmailDFileNameWithoutExtension, MyScheduleEmailDFileExtension)
                        .FileIsPasswordProtected = "N"
                        .FilePassword = String.Empty
                        .EmailSubject = EmailSubject
                        .EmailMessageBodyMode = EmailMessageBodyMode
                        .EmailMessageBodyPlainText = EmailMessageBodyPlainText
                        .EmailMessageBodyHTML = EmailMessageBodyHTML
                        ' The detail starts as SCHEDULED with no process data and a retry count of
                        ' 0. The sending step later overwrites these fields with SUCCESS or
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
                        .CreateBy = ScheduleEmail.CreateBy
                        .CreateDate = ScheduleEmail.CreateDate
                        .EditBy = ScheduleEmail.EditBy
                        .EditDate = ScheduleEmail.EditDate
                        .Stamp = ScheduleEmail.Stamp

                        ' Set to "N", so at send time an empty MasterData result leads to no email
                        ' being sent.
                        .EnableEmailSendWithEmptyData = "N"
                    End With
                    ScheduleEmailDList.Add(ScheduleEmailD)

                    Dim ScheduleEmailDQueryList As New List(Of AcEInvoiceEmailScheduleDReportQuery)
                    ' Fills the query list before the save, so the three kinds of row are inserted
                    ' together in the order DoSaveToDatabase uses.
                    DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ScheduleEmailDQueryList, ScheduleEmailD, ScheduleEmail)

                    Dim errMsg As String = String.Empty
                    ' A save failure becomes an exception here. The outer handler catches it and
                    ' stops all remaining documents and tasks.
                    If Not DoSaveToDatabase(ScheduleEmail, ScheduleEmailDList, ScheduleEmailDQueryList, errMsg) Then
                        Throw New Exception("Failed to save to database. " & errMsg)
                    End If

                    lblProgress.Text = String.Format("    Generated scheduled email for Document saved to database.")
                    DoAddLog(lblProgress.Text)

                Next

            Next

            ' Reached only when every task and document was saved. It clears the progress bar
            ' before the sending phase resets it again.
            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0

            lblProgress.Text = String.Format("Process completed.")
            Application.DoEvents()

            ' Success is set before sending starts, and a top-level failure in
            ' DoSendScheduledEInvoiceEmail can later change it to Failed.
            SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            ' The failure entry stores False and the exception message. The other AddToTaskLog
            ' text fields are passed empty and the count as 0.
            logBool1 = False
            logStr1 = ex.Message

            lblProgress.Text = String.Format("Process completed with errors.")
            SyncErrorLog.AppendLine(ex.Message)

            SyncStatus = SyncStatusEnum.Failed

            Application.DoEvents()

            LogEndDate = Now
            Dim ts1 As TimeSpan = LogEndDate - LogStartDate
            ' The duration is the end time minus LogStartDate, in milliseconds. A failure 2.5
            ' seconds after start is logged as 2500.
            AddToTaskLog(LogDateNow, LogSerialNo, logBool1, logStr1, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, LogStartDate, LogEndDate, Convert.ToInt64(ts1.TotalMilliseconds))
        End Try

        Try
            ' Errors from closing are ignored, so the sending phase below always runs.
            FmyConnection.Close()
        Catch ex As Exception

        End Try

        ' Runs after generation whether or not it succeeded, on its own connection. Schedules
        ' saved before an error are therefore still sent in this same call.
        DoSendScheduledEInvoiceEmail()

    End Sub

End Class

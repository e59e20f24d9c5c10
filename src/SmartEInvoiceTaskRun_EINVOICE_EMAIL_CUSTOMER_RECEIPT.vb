Imports System.IO
Imports System.IO.Compression
Imports DevExpress.Utils.Serializing
Imports ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule
Imports MailBee
Imports Newtonsoft.Json

''' <summary>
''' Background task for customer receipts. DoSyncData schedules new receipt emails into the schedule
''' tables, then one of the two send methods processes the pending rows.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_RECEIPT
    Inherits SmartEInvoiceTaskBase
    ''' <summary>
    ''' Replaced with a fresh connection at the start of DoSyncData, which runs the task and
    ''' document selection queries on it and closes it before sending. The single-email send loop
    ''' and the consolidated build loop also hand this field to each
    ''' SmartEInvoiceEmailScheduleManager they create. The consolidated zip send passes its own open
    ''' connection instead.
    ''' </summary>
    Dim FmyConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' FTableReportParams names both the parameter table and the query row that the send loops
    ''' skip, so both uses must stay equal.
    ''' </summary>
    Dim FTableReportParams As String = "ReportParams"
    ''' <summary>
    ''' Name of the second table in the serialized report dataset, which lists every registered data
    ''' source next to the single-row ReportParams table. Changing it changes the table name inside
    ''' the DataSourceObject of every query row saved afterwards.
    ''' </summary>
    Dim FTableReportDataSource As String = "ReportDataSource"

    ''' <summary>
    ''' FReportObjectID is the key for custom stored procedure lookups and the folder name under
    ''' Email\Schedule\EInvoice.
    ''' </summary>
    Dim FReportObjectID As String = "ims71420AcCusReceiptM"
    ''' <summary>
    ''' Written as CreateBy and EditBy on every scheduled master row. It is also written as
    ''' EmailProcessBy each time a send loop stamps SUCCESS or FAILED on a detail row.
    ''' </summary>
    Dim FProcessBy As String = "PROCESS MANAGER"
    ''' <summary>
    ''' Passed as the DocumentType argument to the task selection, document selection and pending
    ''' email procedures, so all three steps filter on the same text. Changing it here changes which
    ''' rows each step sees.
    ''' </summary>
    Dim FDocumentType As String = "Customer Receipt"

    ''' <summary>
    ''' Adds nothing of its own and hands the trigger method to the base class unchanged. The
    ''' SyncTriggerMethod value that the send loops compare with AUTO is not set anywhere in this
    ''' class.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()

        ' This task ID is sent as text to the task, document and pending email procedures.
        ' Together with FDocumentType, it is one of the filters that keeps those procedures to
        ' this task type.
        AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_RECEIPT

    End Sub

    ''' <summary>
    ''' Inserts one AcEInvoiceEmailScheduleM row, its AcEInvoiceEmailScheduleD rows and its report
    ''' query rows through three separate adapters. No shared transaction is opened here, so if a
    ''' later Update fails, the rows already written by an earlier one stay. Returns False with the
    ''' exception message in paramError on any failure.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM _
                                   , ByRef paramMyAcEInvoiceEmailScheduleD As List(Of AcEInvoiceEmailScheduleD) _
                                   , ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of AcEInvoiceEmailScheduleDReportQuery) _
                                   , ByRef paramError As String) As Boolean
        ' Stays False unless every step through Commit succeeds. The catch below sets it False
        ' again and fills paramError, which DoSyncData turns into an exception.
        Dim result As Boolean = False

        Try
            ' WHERE 1 = 2 returns no rows but gives Fill the column schema. Every row added below
            ' is therefore in Added state, and Update issues only INSERTs.
            Dim StrSQLMaster As String = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
            Dim StrSQLDT As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
            Dim StrSQLDTDataSource As String = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"

            ' Fill opens and closes the connection itself. It is then opened for the three
            ' Updates, which share one transaction.
            Using cn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' Each adapter is paired with a SqlCommandBuilder so that GetInsertCommand can
                ' later derive an INSERT from the column schema that Fill reads from the empty
                ' SELECT.
                Dim daMaster As New SqlClient.SqlDataAdapter(StrSQLMaster, cn)
                Dim dbMaster As New SqlClient.SqlCommandBuilder(daMaster)

                Dim daDT As New SqlClient.SqlDataAdapter(StrSQLDT, cn)
                Dim dbDT As New SqlClient.SqlCommandBuilder(daDT)

                Dim daDTDataSource As New SqlClient.SqlDataAdapter(StrSQLDTDataSource, cn)
                Dim dbDTDataSource As New SqlClient.SqlCommandBuilder(daDTDataSource)

                Dim dtMaster As New DataTable("AcEInvoiceEmailScheduleM")
                Dim dtDT As New DataTable("AcEInvoiceEmailScheduleD")
                Dim dtDTDataSource As New DataTable("AcEInvoiceEmailScheduleDReportQuery")
                ' The three Fill calls run before cn.Open, so each opens and closes the connection
                ' on its own. After them the tables have the database columns but no rows.
                daMaster.Fill(dtMaster)
                daDT.Fill(dtDT)
                daDTDataSource.Fill(dtDTDataSource)

                ' Each assignment names a column by text. A name missing from the table throws
                ' ArgumentException, which lands in the catch below and returns False before
                ' anything is written.
                Dim dr As DataRow
                dr = dtMaster.NewRow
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
                dtMaster.Rows.Add(dr)

                ' Adds one DataRow per detail model, each in Added state. DoSyncData always passes
                ' a list of one detail, but the loop handles any count, including none.
                For Each m As AcEInvoiceEmailScheduleD In paramMyAcEInvoiceEmailScheduleD
                    Dim dr2 As DataRow
                    dr2 = dtDT.NewRow
                    dr2("AcEInvoiceEmailScheduleDID") = m.AcEInvoiceEmailScheduleDID
                    dr2("AcEInvoiceEmailScheduleMID") = m.AcEInvoiceEmailScheduleMID
                    dr2("ItemNo") = m.ItemNo
                    dr2("ItemDisplaySeq") = m.ItemDisplaySeq
                    dr2("AcCompanyID") = m.AcCompanyID
                    dr2("ScheduleDate") = m.ScheduleDate
                    dr2("ScheduleDateTime") = m.ScheduleDateTime
                    dr2("Report_AsAtDate") = m.Report_AsAtDate
                    dr2("Report_DateFrom") = m.Report_DateFrom
                    dr2("Report_DateTo") = m.Report_DateTo
                    ' FileAttachment, EmailMessageFile and the four process and send dates are
                    ' always stored as DBNull, whatever the model holds.
                    dr2("FileAttachment") = DBNull.Value
                    dr2("FileNameAttachment") = m.FileNameAttachment
                    dr2("FileIsPasswordProtected") = m.FileIsPasswordProtected
                    dr2("FilePassword") = m.FilePassword
                    dr2("EmailSubject") = m.EmailSubject
                    dr2("EmailMessageBodyMode") = m.EmailMessageBodyMode
                    dr2("EmailMessageBodyPlainText") = m.EmailMessageBodyPlainText
                    dr2("EmailMessageBodyHTML") = m.EmailMessageBodyHTML
                    dr2("EmailProcessStatus") = m.EmailProcessStatus
                    dr2("EmailProcessBy") = m.EmailProcessBy
                    dr2("EmailProcessMethod") = m.EmailProcessMethod
                    dr2("EmailProcessDate") = DBNull.Value
                    dr2("EmailProcessDateTime") = DBNull.Value
                    dr2("EmailSendStartDate") = DBNull.Value
                    dr2("EmailSendEndDate") = DBNull.Value
                    dr2("EmailProcessLog") = m.EmailProcessLog
                    dr2("EmailMessageFile") = DBNull.Value
                    dr2("EmailRetrySendCount") = m.EmailRetrySendCount
                    dr2("AcEmailBatchID") = m.AcEmailBatchID
                    dr2("CreateBy") = m.CreateBy
                    dr2("CreateDate") = m.CreateDate
                    dr2("EditBy") = m.EditBy
                    dr2("EditDate") = m.EditDate
                    dr2("Stamp") = m.Stamp
                    dr2("EnableEmailSendWithEmptyData") = m.EnableEmailSendWithEmptyData
                    dtDT.Rows.Add(dr2)
                Next

                ' Copies each report query model. DataSourceObject carries the compressed report
                ' dataset only for the ReportParams row; the other rows pass whatever the model
                ' holds by default.
                For Each m As AcEInvoiceEmailScheduleDReportQuery In paramMyAcEInvoiceEmailScheduleDReportQuery
                    Dim dr2 As DataRow
                    dr2 = dtDTDataSource.NewRow
                    dr2("AcEInvoiceEmailScheduleDReportQueryID") = m.AcEInvoiceEmailScheduleDReportQueryID
                    dr2("AcEInvoiceEmailScheduleMID") = m.AcEInvoiceEmailScheduleMID
                    dr2("ItemNo") = m.ItemNo
                    dr2("ItemDisplaySeq") = m.ItemDisplaySeq
                    dr2("DataSourceName") = m.DataSourceName
                    dr2("DataSourceQuery") = m.DataSourceQuery
                    dr2("DataSourceQueryPartialBinded") = m.DataSourceQueryPartialBinded
                    dr2("DataSourceQueryRaw") = m.DataSourceQueryRaw
                    dr2("DataSourceObject") = m.DataSourceObject
                    dr2("AcCompanyID") = m.AcCompanyID
                    dr2("CreateBy") = m.CreateBy
                    dr2("CreateDate") = m.CreateDate
                    dr2("EditBy") = m.EditBy
                    dr2("EditDate") = m.EditDate
                    dr2("Stamp") = m.Stamp
                    dtDTDataSource.Rows.Add(dr2)
                Next

                ' The master row is written first, then the rows that carry its
                ' AcEInvoiceEmailScheduleMID.
                cn.Open()
                ' While this transaction is open, every command run on cn must carry it, so both
                ' the SELECT and the generated INSERT of each adapter are given tr. If any Update
                ' throws, Commit is skipped. Disposing the connection at End Using then rolls back
                ' the uncommitted inserts, so none of the three tables keeps a partial set.
                Dim tr As SqlClient.SqlTransaction = cn.BeginTransaction()
                daMaster.SelectCommand.Transaction = tr
                daMaster.InsertCommand = dbMaster.GetInsertCommand()
                daMaster.InsertCommand.Transaction = tr
                daDT.SelectCommand.Transaction = tr
                daDT.InsertCommand = dbDT.GetInsertCommand()
                daDT.InsertCommand.Transaction = tr
                daDTDataSource.SelectCommand.Transaction = tr
                daDTDataSource.InsertCommand = dbDTDataSource.GetInsertCommand()
                daDTDataSource.InsertCommand.Transaction = tr
                ' Each Update sends one INSERT per Added row through the builder's statement. The
                ' three calls run in order: master, then details, then query rows.
                daMaster.Update(dtMaster)
                daDT.Update(dtDT)
                daDTDataSource.Update(dtDTDataSource)
                tr.Commit()
            End Using

            ' Only reached after Commit, so True means all three tables hold the new rows.
            result = True

        Catch ex As Exception
            ' The message text is all the caller receives; the exception type and stack are
            ' dropped.
            paramError = ex.Message
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds the report query rows for one schedule detail and appends them to
    ''' paramAcEInvoiceEmailScheduleDReportQueryList. The first row is named ReportParams and
    ''' carries the whole serialized report dataset. One further row follows for each registered
    ''' data source.
    ''' </summary>
    Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of AcEInvoiceEmailScheduleDReportQuery) _
                                                                    , paramAcEInvoiceEmailScheduleD As AcEInvoiceEmailScheduleD _
                                                                    , paramAcEInvoiceEmailScheduleM As AcEInvoiceEmailScheduleM _
                                                                    ) As Boolean
        Dim result As Boolean = False

        ' The dataset named DSReport ends with two tables: ReportParams with one row, and
        ' ReportDataSource with one row per registered data source. It is serialized into the
        ' first query row.
        Dim DS As DataSet = New DataSet("DSReport")
        Dim DT As New DataTable(FTableReportParams)
        With DT
            .Columns.Add("FilterString", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("IsDuplicatedCopy", GetType(String))
        End With
        ' The parameter table has exactly one row: an empty FilterString, the detail's report date
        ' range, and IsDuplicatedCopy "N".
        Dim dr As DataRow = DT.NewRow
        dr("FilterString") = String.Empty
        dr("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
        dr("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
        dr("IsDuplicatedCopy") = "N"
        DT.Rows.Add(dr)

        ' Builds a one-row SELECT of literals that reproduces the ReportParams row as columns. For
        ' a detail whose dates fall on one day D, the result is SELECT CAST('' AS NVARCHAR(100))
        ' AS FilterString, CAST('D' AS DATETIME) AS DateFrom, CAST('D' AS DATETIME) AS DateTo,
        ' CAST('N' AS NVARCHAR(100)) AS IsDuplicatedCopy FROM AcUtilDual. D is written as
        ' yyyy-MM-dd, and each column sits on its own line.
        Dim StrSQL As New System.Text.StringBuilder


        Dim index As Integer = 1
        ' Build the SELECT clause from DataRow columns
        If dr.Table.Columns.Count > 0 Then
            ' DT gets four columns above, so this branch always runs and StrSQL is never left
            ' empty.
            StrSQL.AppendLine("SELECT ")

            For Each col As DataColumn In dr.Table.Columns
                If col.DataType Is GetType(DateTime) Then
                    ' The literal keeps only the date part, so any time of day on Report_DateFrom
                    ' or Report_DateTo is dropped. A DBNull in the row makes Convert.ToDateTime
                    ' throw.
                    StrSQL.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(dr(col)).ToString("yyyy-MM-dd"))
                ElseIf col.DataType Is GetType(Int32) Then
                    ' The four columns defined above never reach the Int32 or Decimal branch.
                    ' These branches only matter if a column of that type is added to DT.
                    StrSQL.AppendFormat("CAST('{0}' AS INTEGER)", dr(col).ToString())
                ElseIf col.DataType Is GetType(Decimal) Then
                    StrSQL.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", dr(col).ToString())
                ElseIf col.DataType Is GetType(String) Then
                    ' SQL Server cuts any text longer than 100 characters when it CASTs to
                    ' NVARCHAR(100). The value is placed between single quotes exactly as it
                    ' stands.
                    StrSQL.AppendFormat("CAST('{0}' AS NVARCHAR(100))", dr(col).ToString())
                Else
                    ' Any other column type is emitted as a quoted literal with no CAST, which
                    ' leaves its SQL type to the server.
                    StrSQL.AppendFormat("'{0}'", dr(col).ToString())
                End If

                StrSQL.Append(" AS ")
                StrSQL.Append(col.ColumnName)

                ' index runs from 1 to the column count, so every column but the last is followed
                ' by a comma. With four columns, commas follow columns 1 to 3.
                If index < dr.Table.Columns.Count Then
                    StrSQL.Append(", ")
                End If

                ' Ends each column on its own line, so the comma from the previous step stays at
                ' the end of that column's line.
                StrSQL.AppendLine("")

                index += 1
            Next

            StrSQL.AppendLine("FROM AcUtilDual")
        End If

        ' Receives one row per data source from RegisterReportDataSource. The loop further down
        ' reads its ItemNo, DataSourceName, DataSourceQuery, DataSourceQueryFullBind and
        ' DataSourceQueryRaw columns to build the remaining query rows.
        Dim DT_ReportDataSource As New DataTable(FTableReportDataSource)
        With DT_ReportDataSource
            .Columns.Add("ItemNo", GetType(Integer))
            .Columns.Add("DataSourceName", GetType(String))
            .Columns.Add("DataSourceQuery", GetType(String))
            .Columns.Add("DateFrom", GetType(DateTime))
            .Columns.Add("DateTo", GetType(DateTime))
            .Columns.Add("AsAtDate", GetType(DateTime))
            .Columns.Add("DataSourceQueryFullBind", GetType(String))
            .Columns.Add("DataSourceQueryRaw", GetType(String))
        End With

        ' These names become DataSourceName on the saved query rows. The text "MasterData" must
        ' stay equal to the literal that both send loops check when deciding whether a document
        ' has data.
        Dim DataSource_Name_MasterData As String = "MasterData"
        Dim DataSource_StoredProcName_MasterData As String = "pfims71420AcCusReceiptM"
        Dim DataSource_Name_DetailData As String = "DetailData"
        Dim DataSource_StoredProcName_DetailData As String = "pfims71420AcCusReceiptD"
        Dim DataSource_Name_PaymentData As String = "PaymentData"
        Dim DataSource_StoredProcName_PaymentData As String = "pfims71420AcCusReceiptPayment"
        Dim DataSource_Name_GSTSummaryData As String = "GSTSummaryData"
        Dim DataSource_StoredProcName_GSTSummaryData As String = "pfims71420AcCusReceiptMGSTSummary"
        Dim DataSource_Name_CreditNoteSummaryData As String = "CreditNoteAdjustmentData"
        Dim DataSource_StoredProcName_CreditNoteSummaryData As String = "pfims71420AcCusReceiptCreditNoteAdjustmentDetail"

        ' When custom queries are enabled, each built-in stored procedure name is looked up by
        ' FReportObjectID and data source name, with the built-in name passed along.
        Dim EnableReportCustomQuery As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(Me.AcCompanyID, myDBConnection)
        ' With custom queries off, the five built-in procedure names above are used unchanged and
        ' the custom data source table is never read.
        If EnableReportCustomQuery Then
            DataSource_StoredProcName_MasterData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DataSource_Name_MasterData, DataSource_StoredProcName_MasterData, myDBConnection)
            DataSource_StoredProcName_DetailData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DataSource_Name_DetailData, DataSource_StoredProcName_DetailData, myDBConnection)
            DataSource_StoredProcName_PaymentData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DataSource_Name_PaymentData, DataSource_StoredProcName_PaymentData, myDBConnection)
            DataSource_StoredProcName_GSTSummaryData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DataSource_Name_GSTSummaryData, DataSource_StoredProcName_GSTSummaryData, myDBConnection)
            DataSource_StoredProcName_CreditNoteSummaryData = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DataSource_Name_CreditNoteSummaryData, DataSource_StoredProcName_CreditNoteSummaryData, myDBConnection)
        End If

        ' Both ends of BETWEEN use the same document number, so the filter matches only that one
        ' AcCusReceiptMID.
        Dim Document_Filter As New SymeTra("AcCusReceiptMID BETWEEN @DocumentNo#s AND @DocumentNo#s")
        ' The same filter script is passed as FilterCriteria to every data source, so each
        ' procedure is restricted to the one receipt in the master row's DocumentNumber.
        Document_Filter.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)
        Dim Document_Filter_Script As String = Document_Filter.GenerateScript(False)

        ' Filter by Accessible Locations
        Dim IsFilterByUserRights As Boolean = False


        'Set Command Object
        Dim cmdMaster As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", DataSource_StoredProcName_MasterData))
        cmdMaster.SetParameter("FilterCriteria", Document_Filter_Script, True)
        cmdMaster.SetParameter("IsFiltered", "Y", True)
        cmdMaster.SetParameter("CustomerFilter", String.Empty, True)
        cmdMaster.SetParameter("CustomerIsFiltered", "N", True)
        ' IsFilterByUserRights is set False above and never changed, so this and every later data
        ' source take the Else branch with AccessibleLocationIsFiltered "N". Both branches pass an
        ' empty AccessibleLocationFilter; only the flag differs.
        If IsFilterByUserRights Then
            cmdMaster.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdMaster.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            cmdMaster.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdMaster.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        ' The dates come from the detail row. Because DoSyncData sets both DateFrom and DateTo to
        ' the document date, each data source covers that single day.
        cmdMaster.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdMaster.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        cmdMaster.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Uses the same nine parameters and values as cmdMaster; only the procedure differs, so
        ' detail lines are filtered by the same receipt and dates.
        Dim cmdDetail As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", DataSource_StoredProcName_DetailData))
        cmdDetail.SetParameter("FilterCriteria", Document_Filter_Script, True)
        cmdDetail.SetParameter("IsFiltered", "Y", True)
        cmdDetail.SetParameter("CustomerFilter", String.Empty, True)
        cmdDetail.SetParameter("CustomerIsFiltered", "N", True)
        If IsFilterByUserRights Then
            cmdDetail.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdDetail.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            cmdDetail.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdDetail.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        cmdDetail.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdDetail.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        cmdDetail.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Payment data uses the same parameter set as cmdMaster, with its own procedure.
        Dim cmdPayment As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", DataSource_StoredProcName_PaymentData))
        cmdPayment.SetParameter("FilterCriteria", Document_Filter_Script, True)
        cmdPayment.SetParameter("IsFiltered", "Y", True)
        cmdPayment.SetParameter("CustomerFilter", String.Empty, True)
        cmdPayment.SetParameter("CustomerIsFiltered", "N", True)
        If IsFilterByUserRights Then
            cmdPayment.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdPayment.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            cmdPayment.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdPayment.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        cmdPayment.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdPayment.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        cmdPayment.SetParameter("AcCompanyID", AcCompanyID, True)

        ' GST summary data uses the same parameter set as cmdMaster, with its own procedure.
        Dim cmdGSTSummary As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", DataSource_StoredProcName_GSTSummaryData))
        cmdGSTSummary.SetParameter("FilterCriteria", Document_Filter_Script, True)
        cmdGSTSummary.SetParameter("IsFiltered", "Y", True)
        cmdGSTSummary.SetParameter("CustomerFilter", String.Empty, True)
        cmdGSTSummary.SetParameter("CustomerIsFiltered", "N", True)
        If IsFilterByUserRights Then
            cmdGSTSummary.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdGSTSummary.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            cmdGSTSummary.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdGSTSummary.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        cmdGSTSummary.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdGSTSummary.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        cmdGSTSummary.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Only the credit note procedure takes the extra trailing IsShowPaymentHistoryDetails
        ' parameter, set to "N". Custom data sources below do not receive it.
        Dim cmdCreditNoteSummary As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s,@IsShowPaymentHistoryDetails#s ", DataSource_StoredProcName_CreditNoteSummaryData))
        cmdCreditNoteSummary.SetParameter("FilterCriteria", Document_Filter_Script, True)
        cmdCreditNoteSummary.SetParameter("IsFiltered", "Y", True)
        cmdCreditNoteSummary.SetParameter("CustomerFilter", String.Empty, True)
        cmdCreditNoteSummary.SetParameter("CustomerIsFiltered", "N", True)
        If IsFilterByUserRights Then
            cmdCreditNoteSummary.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdCreditNoteSummary.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            cmdCreditNoteSummary.SetParameter("AccessibleLocationFilter", String.Empty, True)
            cmdCreditNoteSummary.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        cmdCreditNoteSummary.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        cmdCreditNoteSummary.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        cmdCreditNoteSummary.SetParameter("AcCompanyID", AcCompanyID, True)
        cmdCreditNoteSummary.SetParameter("IsShowPaymentHistoryDetails", "N", True)

        ' Report_DateFrom and Report_DateTo must both have values, or .Value throws here. The
        ' as-at date passed for each data source is Report_DateTo. The built-in sources take
        ' ItemNo 1 to 5.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DT_ReportDataSource, 1, DataSource_Name_MasterData, cmdMaster.GenerateScriptWithoutDateBinding, cmdMaster.GenerateScript(False), cmdMaster.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DT_ReportDataSource, 2, DataSource_Name_DetailData, cmdDetail.GenerateScriptWithoutDateBinding, cmdDetail.GenerateScript(False), cmdDetail.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DT_ReportDataSource, 3, DataSource_Name_PaymentData, cmdPayment.GenerateScriptWithoutDateBinding, cmdPayment.GenerateScript(False), cmdPayment.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DT_ReportDataSource, 4, DataSource_Name_GSTSummaryData, cmdGSTSummary.GenerateScriptWithoutDateBinding, cmdGSTSummary.GenerateScript(False), cmdGSTSummary.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DT_ReportDataSource, 5, DataSource_Name_CreditNoteSummaryData, cmdCreditNoteSummary.GenerateScriptWithoutDateBinding, cmdCreditNoteSummary.GenerateScript(False), cmdCreditNoteSummary.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)

        If EnableReportCustomQuery Then
            ' Each configuration row must supply ItemNo, CustomQueryName and DataSourceName. A
            ' DBNull ItemNo makes Convert.ToInt32 throw. Nothing here prevents a custom ItemNo
            ' from equalling one of the built-in numbers.
            Dim dtCustomDataSource As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)

            ' Custom data sources take ItemNo and DataSourceName from their configuration row and
            ' are registered after the five built-ins.
            For Each dr2 As DataRow In dtCustomDataSource.Rows
                Dim ItemNo As Integer = Convert.ToInt32(dr2("ItemNo"))
                Dim CustomQueryName As String = dr2("CustomQueryName").ToString()
                Dim DataSourceName As String = dr2("DataSourceName").ToString()

                ' The configured CustomQueryName becomes the procedure name between square
                ' brackets, with the same nine parameters as the built-ins.
                Dim CustomDataSource As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", CustomQueryName))
                With CustomDataSource
                    .SetParameter("FilterCriteria", Document_Filter_Script, True)
                    .SetParameter("IsFiltered", "Y", True)
                    .SetParameter("CustomerFilter", String.Empty, True)
                    .SetParameter("CustomerIsFiltered", "N", True)
                    If IsFilterByUserRights Then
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
                ' Registered into the same table as the built-ins, so its row becomes one more
                ' query row in the loop below.
                SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(DT_ReportDataSource, ItemNo, DataSourceName, CustomDataSource.GenerateScriptWithoutDateBinding, CustomDataSource.GenerateScript(False), CustomDataSource.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
            Next
        End If

        ' Both tables are added only after every data source is registered, so the serialized copy
        ' includes the custom sources.
        DS.Tables.Add(DT)
        DS.Tables.Add(DT_ReportDataSource)

        ' The wrapper's DsReport holds the whole dataset for XML serialization.
        Dim s As New SerializeReportDataset
        s.DsReport = DS

        ' ItemDisplaySeq is 1 for the ReportParams row and then 2, 3, ... for the data sources.
        ' With the five built-ins and no custom sources, the rows are numbered 1 to 6.
        Dim sd As New AcEInvoiceEmailScheduleDReportQuery
        Dim sdCount As Integer = 1

        With sd
            ' Every query row gets its own GUID. AcEInvoiceEmailScheduleMID ties it to the master
            ' saved in the same DoSaveToDatabase call.
            .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
            .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
            ' Every query row copies the detail's ItemNo. The send step loads these rows by
            ' schedule ID and ItemNo.
            .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
            .ItemDisplaySeq = sdCount
            ' This name must equal FTableReportParams, because both send loops skip this row when
            ' running data source queries.
            .DataSourceName = FTableReportParams
            ' The same literal SELECT goes into all three query columns of this row, because it
            ' has no date binding that could differ between them.
            .DataSourceQuery = StrSQL.ToString
            .DataSourceQueryPartialBinded = StrSQL.ToString
            .DataSourceQueryRaw = StrSQL.ToString
            ' The dataset is serialized to XML, encoded as UTF-8 bytes and compressed with
            ' SmartLib.Compress. Only this first row sets DataSourceObject.
            .DataSourceObject = SmartLib.Compress(System.Text.ASCIIEncoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(Of SerializeReportDataset)(s)))
            .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
            .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
            .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
            ' Stamp starts at 0 on new query rows, as it does on the master.
            .Stamp = 0
        End With
        ' The list is appended to, not cleared. DoSyncData passes a fresh empty list for each
        ' document, so the list ends with that document's rows only.
        paramAcEInvoiceEmailScheduleDReportQueryList.Add(sd)

        ' Rows go into a separate list first and are appended together. This keeps the
        ' ReportParams row first, followed by the data source rows in the table's row order.
        Dim tempList As New List(Of AcEInvoiceEmailScheduleDReportQuery)
        For Each dr2 As DataRow In DT_ReportDataSource.Rows
            Dim ItemNo As Integer = Convert.ToInt32(dr2("ItemNo"))
            Dim DataSourceName As String = dr2("DataSourceName").ToString()
            Dim DataSourceQuery As String = dr2("DataSourceQuery").ToString()
            Dim DataSourceQueryFullBind As String = dr2("DataSourceQueryFullBind").ToString()
            ' A DBNull in any of these columns becomes an empty string through ToString, so a
            ' missing query is saved as empty text rather than failing.
            Dim DataSourceQueryRaw As String = dr2("DataSourceQueryRaw").ToString()

            ' Incremented before use, so the first data source row gets ItemDisplaySeq 2.
            sdCount += 1

            Dim sd2 As New AcEInvoiceEmailScheduleDReportQuery

            With sd2
                .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
                .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
                .ItemDisplaySeq = sdCount
                .DataSourceName = DataSourceName
                ' The column names do not line up one-to-one. DataSourceQuery stores the fully
                ' bound script, and DataSourceQueryPartialBinded stores what the data source table
                ' holds as DataSourceQuery.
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
            tempList.Add(sd2)
        Next
        paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(tempList)
        Return result
    End Function

    ''' <summary>
    ''' Sends one email per pending schedule row. For each row it loads data sources, company and
    ''' user profiles, runs each query, builds the report, sends, then writes SUCCESS or FAILED onto
    ''' the detail row. An error in one row is caught so the next row still runs.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail() As Boolean
        Dim result As Boolean

        Dim dtTask As New DataTable
        ' A connection of its own, opened here and closed in Finally. The pending-row query, the
        ' data source reads and the status updates of this method all run on it.
        Dim cn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            cn.Open()

            Dim StrSQL As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"

            Using da As New SqlClient.SqlDataAdapter(StrSQL, cn)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    ' Every command in this method waits up to 600 seconds before timing out.
                    .SelectCommand.CommandTimeout = 600
                    ' Now is the cutoff passed to pfGetPendingScheduledEInvoiceEmail for selecting
                    ' pending rows.
                    .SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
                    .SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                    .SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
                    .SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                    .SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                    ' All pending rows are read before sending starts, so rows scheduled while the
                    ' loop runs are not seen by it.
                    .Fill(dtTask)
                End With
            End Using

            Dim schedTaskCount As Integer = 0
            Dim schedTaskTotalCount As Integer = dtTask.Rows.Count

            ' The bar runs from 0 to the pending row count and advances once per row, whether the
            ' row succeeds or fails.
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = schedTaskTotalCount

            For Each drTask As DataRow In dtTask.Rows
                Dim TaskAcCompanyID As String = drTask("AcCompanyID").ToString()
                Dim AcEInvoiceEmailScheduleMID As String = drTask("AcEInvoiceEmailScheduleMID").ToString()
                ' These reads sit outside the per-row Try. A DBNull ScheduleDateTime makes
                ' Convert.ToDateTime throw into the outer catch, which stops the loop for all
                ' later rows and marks the sync Failed.
                Dim ScheduleDateTime As DateTime = Convert.ToDateTime(drTask("ScheduleDateTime"))
                Dim ReportTitle As String = drTask("ReportTitle").ToString()
                Dim DocumentNumber As String = drTask("DocumentNumber").ToString()
                Dim DocumentType As String = drTask("DocumentType").ToString()
                ' Only the exact text "Y" turns this on; any other value, including empty, means
                ' False.
                Dim EnableEmailSendWithEmptyData As Boolean = IIf(drTask("EnableEmailSendWithEmptyData").ToString() = "Y", True, False)

                Dim HasData As Boolean = False
                ' This start time is stored as the process date, process date-time and send start
                ' of this row, whether it succeeds or fails.
                Dim EmailProcessDateTimeStart As DateTime = Now

                schedTaskCount += 1

                lblProgress.Text = String.Format("Sending scheduled email: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", AcEInvoiceEmailScheduleMID, ScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), ReportTitle, schedTaskCount.ToString, schedTaskTotalCount.ToString)
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1

                ' DoEvents lets the progress label and bar repaint between rows while this work
                ' holds the calling thread.
                Application.DoEvents()

                ' Also created outside the per-row Try. Its EmailHeader supplies the schedule ID,
                ' ItemNo, company and user used by every lookup and status update below.
                Dim reportEmailSend As New SmartEInvoiceEmailScheduleManager(drTask, FmyConnection)

                Try
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", DocumentNumber, DocumentType))
                    DoAddLog("  Preparing email data sources...[1/9]")

                    ' Returns the query rows saved for this schedule and ItemNo.
                    ' DoAddEmailReportDataSources turns them into EmailReportDataSource.
                    Dim StrSQL_Load_Data_Source As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim dt_Load_Data_Source As New DataTable
                    Using da As New SqlClient.SqlDataAdapter(StrSQL_Load_Data_Source, cn)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", reportEmailSend.EmailHeader.AcEInvoiceEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("ItemNo", reportEmailSend.EmailHeader.ItemNo)
                            .SelectCommand.Parameters.AddWithValue("AcCompanyID", reportEmailSend.EmailHeader.AcCompanyID)
                            .Fill(dt_Load_Data_Source)
                        End With
                    End Using

                    reportEmailSend.DoAddEmailReportDataSources(dt_Load_Data_Source)

                    DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")

                    ' Company profile rows are filtered by the header's company and user profile
                    ' rows by the header's AcUserID. Both are read before either is added to the
                    ' report.
                    Dim StrSQLCompanyProfile As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim dtCompanyProfile As New DataTable
                    Using da As New SqlClient.SqlDataAdapter(StrSQLCompanyProfile, cn)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcCompanyID", reportEmailSend.EmailHeader.AcCompanyID)
                            .Fill(dtCompanyProfile)
                        End With
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/9]")

                    Dim StrSQLUserProfile As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim dtUserProfile As New DataTable
                    Using da As New SqlClient.SqlDataAdapter(StrSQLUserProfile, cn)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcUserID", reportEmailSend.EmailHeader.AcUserID)
                            .Fill(dtUserProfile)
                        End With
                    End Using

                    reportEmailSend.DoAddReportData_CompanyProfile(dtCompanyProfile, "Company Profile")
                    reportEmailSend.DoAddReportData_UserProfile(dtUserProfile, "User Profile")

                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")

                    ' Adds the parameter data from the loaded ReportParams row, which is why the
                    ' loop below skips that row.
                    reportEmailSend.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")

                    For Each m As SmartEInvoiceEmailScheduleReportDataSource In reportEmailSend.EmailReportDataSource
                        ' The ReportParams row has no query to run here, because its data was
                        ' added by DoAddReportData_ReportParams.
                        If m.DataSourceName.Equals(FTableReportParams) = False Then
                            Dim dt As New DataTable

                            Dim StrSQLData As String = m.DataSourceQuery
                            ' The stored query text already has its values bound, so it runs as
                            ' plain text with no parameters.
                            Using da As New SqlClient.SqlDataAdapter(StrSQLData, cn)
                                With da
                                    .SelectCommand.CommandType = CommandType.Text
                                    .SelectCommand.CommandTimeout = 600
                                    .Fill(dt)
                                End With
                            End Using

                            ' Only MasterData rows count toward HasData; empty detail, payment or
                            ' summary sources do not change it.
                            If m.DataSourceName.Equals("MasterData") Then
                                If dt.Rows.Count > 0 Then
                                    HasData = True
                                End If
                            End If

                            ' Every non-parameter source is added under its DataSourceName, even
                            ' when it returned no rows.
                            reportEmailSend.DoAddReportData(dt, m.DataSourceName)
                        End If
                    Next

                    ' DoReport_Build gets Nothing for both path and file name here. The
                    ' consolidated loop instead passes the run folder and the stored attachment
                    ' name.
                    DoAddLog("  Preparing report...[6/9]")

                    ' Report Build
                    reportEmailSend.DoReport_Build(Nothing, Nothing)

                    ' The third send argument is False here and True in the consolidated send. The
                    ' zip path is Nothing here; the consolidated send fills it with the zip file.
                    DoAddLog("  Sending email...[7/9]")

                    ' Report Email Send
                    reportEmailSend.DoReport_SendEmail(EnableEmailSendWithEmptyData, HasData, False, Nothing)

                    DoAddLog("  Saving record state...[8/9]")

                    ' Reloads the detail row after sending, so the status and the header's
                    ' subject, body and attachment name can be written back.
                    Dim dtEIDocHeader As New DataTable

                    ' SqlCommandBuilder can build the UPDATE only if this SELECT * returns a
                    ' primary key or unique column of AcEInvoiceEmailScheduleD. A row that is not
                    ' found is left without any status.
                    Dim StrSQL_EIDocHeader As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using da As New SqlClient.SqlDataAdapter(StrSQL_EIDocHeader, cn)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", reportEmailSend.EmailHeader.AcEInvoiceEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("ItemNo", reportEmailSend.EmailHeader.ItemNo)
                            ' The builder is created before Fill, and da.Update uses the UPDATE it
                            ' derives from this SELECT's schema.
                            Dim dbEIDocHeader As New SqlClient.SqlCommandBuilder(da)
                            .Fill(dtEIDocHeader)
                            If dtEIDocHeader.Rows.Count > 0 Then
                                With dtEIDocHeader.Rows(0)
                                    If reportEmailSend.EmailHeader.FileNameAttachment IsNot Nothing Then
                                        ' Names longer than 100 characters are cut, so a
                                        ' 130-character name keeps its first 100. A null name
                                        ' leaves the stored value as it was.
                                        If reportEmailSend.EmailHeader.FileNameAttachment.Length > 100 Then
                                            .Item("FileNameAttachment") = reportEmailSend.EmailHeader.FileNameAttachment.Substring(0, 100)
                                        Else
                                            .Item("FileNameAttachment") = reportEmailSend.EmailHeader.FileNameAttachment
                                        End If
                                    End If
                                    ' Subject and body are copied from whatever the manager's
                                    ' header holds after sending, not from the pending row.
                                    .Item("EmailSubject") = reportEmailSend.EmailHeader.EmailSubject
                                    .Item("EmailMessageBodyMode") = reportEmailSend.EmailHeader.EmailMessageBodyMode
                                    .Item("EmailMessageBodyPlainText") = reportEmailSend.EmailHeader.EmailMessageBodyPlainText
                                    .Item("EmailMessageBodyHTML") = reportEmailSend.EmailHeader.EmailMessageBodyHTML
                                    ' The row is marked SUCCESS both when the email went out and
                                    ' when it was skipped for empty data. Only EmailProcessLog
                                    ' tells the two cases apart.
                                    .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                                    .Item("EmailProcessBy") = FProcessBy
                                    ' AUTO is stored only for an AUTO trigger; every other trigger
                                    ' method is recorded as MANUAL.
                                    If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                        .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                    Else
                                        .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                    End If
                                    ' EmailProcessDate keeps only the date part of the start time,
                                    ' while the next two fields keep the full time.
                                    .Item("EmailProcessDate") = EmailProcessDateTimeStart.Date
                                    .Item("EmailProcessDateTime") = EmailProcessDateTimeStart
                                    .Item("EmailSendStartDate") = EmailProcessDateTimeStart
                                    ' Taken when the status is written, so the span from send
                                    ' start to send end covers data loading, report build and the
                                    ' send itself.
                                    .Item("EmailSendEndDate") = Now
                                    ' Enable "Y" gives "sent" whatever HasData is. Enable off with
                                    ' MasterData rows also gives "sent". Enable off with empty
                                    ' MasterData gives "No email sent due to empty data."
                                    ' DoSyncData stores "N", so rows it scheduled always take the
                                    ' HasData path.
                                    If EnableEmailSendWithEmptyData Then
                                        .Item("EmailProcessLog") = "Email sent successfully."
                                    ElseIf HasData Then
                                        .Item("EmailProcessLog") = "Email sent successfully."
                                    Else
                                        .Item("EmailProcessLog") = "No email sent due to empty data."
                                    End If
                                    ' A success resets the retry count to 0, while each failure
                                    ' adds one to the stored count.
                                    .Item("EmailRetrySendCount") = 0
                                    ' FileBatchID is read from the header after DoReport_SendEmail
                                    ' returns.
                                    .Item("AcEmailBatchID") = reportEmailSend.EmailHeader.FileBatchID
                                End With
                                da.Update(dtEIDocHeader)
                            End If

                        End With
                    End Using

                    DoAddLog("  Process completed.[9/9]")

                Catch ex As Exception
                    ' The failure message goes to both the live log and SyncErrorLog before the
                    ' row is stamped FAILED.
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)
                    ' This status write sits inside the Catch block. If it throws, the exception
                    ' leaves the per-row Try and reaches the outer catch, which stops the loop for
                    ' all remaining rows.
                    Dim dtEIDocHeader As New DataTable

                    Dim StrSQL_EIDocHeader As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Using da As New SqlClient.SqlDataAdapter(StrSQL_EIDocHeader, cn)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", reportEmailSend.EmailHeader.AcEInvoiceEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("ItemNo", reportEmailSend.EmailHeader.ItemNo)
                            Dim dbEIDocHeader As New SqlClient.SqlCommandBuilder(da)
                            .Fill(dtEIDocHeader)
                            If dtEIDocHeader.Rows.Count > 0 Then
                                With dtEIDocHeader.Rows(0)
                                    If reportEmailSend.EmailHeader.FileNameAttachment IsNot Nothing Then
                                        If reportEmailSend.EmailHeader.FileNameAttachment.Length > 100 Then
                                            .Item("FileNameAttachment") = reportEmailSend.EmailHeader.FileNameAttachment.Substring(0, 100)
                                        Else
                                            .Item("FileNameAttachment") = reportEmailSend.EmailHeader.FileNameAttachment
                                        End If
                                    End If
                                    .Item("EmailSubject") = reportEmailSend.EmailHeader.EmailSubject
                                    .Item("EmailMessageBodyMode") = reportEmailSend.EmailHeader.EmailMessageBodyMode
                                    .Item("EmailMessageBodyPlainText") = reportEmailSend.EmailHeader.EmailMessageBodyPlainText
                                    .Item("EmailMessageBodyHTML") = reportEmailSend.EmailHeader.EmailMessageBodyHTML
                                    ' The header fields are written as on success, so a failure
                                    ' still records whatever subject, body and attachment name the
                                    ' header held when the error struck.
                                    .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                                    .Item("EmailProcessBy") = FProcessBy
                                    If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                        .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                    Else
                                        .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                    End If
                                    .Item("EmailProcessDate") = EmailProcessDateTimeStart.Date
                                    .Item("EmailProcessDateTime") = EmailProcessDateTimeStart
                                    .Item("EmailSendStartDate") = EmailProcessDateTimeStart
                                    .Item("EmailSendEndDate") = Now
                                    .Item("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                                    ' The retry count is read back from the row just loaded, so a
                                    ' stored 2 becomes 3.
                                    .Item("EmailRetrySendCount") = Convert.ToInt32(.Item("EmailRetrySendCount")) + 1
                                    .Item("AcEmailBatchID") = reportEmailSend.EmailHeader.FileBatchID
                                End With
                                da.Update(dtEIDocHeader)
                            End If

                        End With
                    End Using
                End Try
            Next

        Catch ex As Exception
            ' Reached only for failures outside the per-row Try, such as the pending-row query or
            ' an unreadable pending row. The rows after that point are not processed.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            ' Runs however the method exits, so the connection is always closed and the progress
            ' label reset.
            cn.Close()
            lblProgress.Text = "-"
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Runs in two phases. First it builds every pending report into paramCustomFilePath. It then
    ''' zips the files by size and sends one email per zip, writing the status onto every detail row
    ''' whose report went into that zip.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail_Consolidated(paramCustomFilePath As String) As Boolean
        Dim result As Boolean

        Dim dtTask As New DataTable
        ' Separate from FmyConnection. Both phases of this method use it, as does the
        ' SmartEInvoiceEmailScheduleManager created for each zip.
        Dim cn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            cn.Open()

            Dim StrSQL As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"

            Using da As New SqlClient.SqlDataAdapter(StrSQL, cn)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.CommandTimeout = 600
                    .SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
                    .SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                    .SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
                    .SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                    .SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                    .Fill(dtTask)
                End With
            End Using

            Dim schedTaskCount As Integer = 0
            Dim schedTaskTotalCount As Integer = dtTask.Rows.Count

            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = schedTaskTotalCount

            ' Collects the header of each row whose report was built. The list drives zip
            ' creation, the matching of files to rows and the status updates.
            Dim reportEmailSendList As New List(Of SmartEInvoiceEmailScheduleHeader)
            ' Each built row's EnableEmailSendWithEmptyData and HasData_MasterData are kept per
            ' header. Before each zip is sent, both are set from the rows in that zip (True if any
            ' row has it), and they decide that zip's send and its log text.
            Dim EnableEmailSendWithEmptyData As Boolean = True
            Dim HasData_MasterData As Boolean = False
            ' Both maps are keyed by the header objects stored in reportEmailSendList and are
            ' looked up with items from that same list.
            Dim enableByHeader As New Dictionary(Of SmartEInvoiceEmailScheduleHeader, Boolean)
            Dim hasDataByHeader As New Dictionary(Of SmartEInvoiceEmailScheduleHeader, Boolean)
            ' One start time is shared by all rows of this run, so every row gets the same process
            ' and send start times.
            Dim EmailProcessDateTimeStart As DateTime = Now

            For Each drTask As DataRow In dtTask.Rows

                ' Created before the per-row Try. A failure in this constructor or in the row
                ' reads below ends the build phase through the outer catch, and no zip is sent.
                Dim reportEmailSend As New SmartEInvoiceEmailScheduleManager(drTask, FmyConnection)

                Dim TaskAcCompanyID As String = drTask("AcCompanyID").ToString()
                Dim AcEInvoiceEmailScheduleMID As String = drTask("AcEInvoiceEmailScheduleMID").ToString()
                Dim ScheduleDateTime As DateTime = Convert.ToDateTime(drTask("ScheduleDateTime"))
                Dim ReportTitle As String = drTask("ReportTitle").ToString()
                Dim DocumentNumber As String = drTask("DocumentNumber").ToString()
                Dim DocumentType As String = drTask("DocumentType").ToString()
                ' This pending row's stored attachment name is passed to DoReport_Build as the
                ' output file name inside paramCustomFilePath.
                Dim AttachmentFileName As String = drTask("FileNameAttachment").ToString()
                EnableEmailSendWithEmptyData = IIf(drTask("EnableEmailSendWithEmptyData").ToString() = "Y", True, False)

                ' Reset for each row so one row's MasterData result never carries into the next
                ' row's entry in hasDataByHeader.
                HasData_MasterData = False

                schedTaskCount += 1

                lblProgress.Text = String.Format("Preparing scheduled email attachment: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", AcEInvoiceEmailScheduleMID, ScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), ReportTitle, schedTaskCount.ToString, schedTaskTotalCount.ToString)
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1

                Application.DoEvents()

                Try
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", DocumentNumber, DocumentType))
                    DoAddLog("  Preparing email data sources...[1/6]")

                    Dim StrSQL_Load_Data_Source As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim dt_Load_Data_Source As New DataTable
                    Using da As New SqlClient.SqlDataAdapter(StrSQL_Load_Data_Source, cn)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", reportEmailSend.EmailHeader.AcEInvoiceEmailScheduleMID)
                            .SelectCommand.Parameters.AddWithValue("ItemNo", reportEmailSend.EmailHeader.ItemNo)
                            .SelectCommand.Parameters.AddWithValue("AcCompanyID", reportEmailSend.EmailHeader.AcCompanyID)
                            .Fill(dt_Load_Data_Source)
                        End With
                    End Using

                    reportEmailSend.DoAddEmailReportDataSources(dt_Load_Data_Source)

                    DoAddLog("  Preparing report dataset (Company Profile)...[2/6]")

                    Dim StrSQLCompanyProfile As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim dtCompanyProfile As New DataTable
                    Using da As New SqlClient.SqlDataAdapter(StrSQLCompanyProfile, cn)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcCompanyID", reportEmailSend.EmailHeader.AcCompanyID)
                            .Fill(dtCompanyProfile)
                        End With
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/6]")

                    Dim StrSQLUserProfile As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim dtUserProfile As New DataTable
                    Using da As New SqlClient.SqlDataAdapter(StrSQLUserProfile, cn)
                        With da
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600
                            .SelectCommand.Parameters.AddWithValue("AcUserID", reportEmailSend.EmailHeader.AcUserID)
                            .Fill(dtUserProfile)
                        End With
                    End Using

                    reportEmailSend.DoAddReportData_CompanyProfile(dtCompanyProfile, "Company Profile")
                    reportEmailSend.DoAddReportData_UserProfile(dtUserProfile, "User Profile")

                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/6]")

                    reportEmailSend.DoAddReportData_ReportParams()

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/6]")

                    For Each m As SmartEInvoiceEmailScheduleReportDataSource In reportEmailSend.EmailReportDataSource
                        If m.DataSourceName.Equals(FTableReportParams) = False Then
                            Dim dt As New DataTable

                            Dim StrSQLData As String = m.DataSourceQuery
                            Using da As New SqlClient.SqlDataAdapter(StrSQLData, cn)
                                With da
                                    .SelectCommand.CommandType = CommandType.Text
                                    .SelectCommand.CommandTimeout = 600
                                    .Fill(dt)
                                End With
                            End Using

                            If m.DataSourceName.Equals("MasterData") Then
                                If dt.Rows.Count > 0 Then
                                    HasData_MasterData = True
                                End If
                            End If

                            reportEmailSend.DoAddReportData(dt, m.DataSourceName)
                        End If
                    Next

                    DoAddLog("  Preparing report...[6/6]")

                    ' Report Build
                    reportEmailSend.DoReport_Build(paramCustomFilePath, AttachmentFileName)

                    ' Only headers whose build finished join the list. A row whose build threw is
                    ' logged, but no status is written onto its detail row here.
                    reportEmailSendList.Add(reportEmailSend.EmailHeader)
                    ' Recorded only after a successful build, alongside the Add. Every header in
                    ' the list therefore has an entry in both maps, and the Any lookups at send
                    ' time cannot miss a key.
                    enableByHeader(reportEmailSend.EmailHeader) = EnableEmailSendWithEmptyData
                    hasDataByHeader(reportEmailSend.EmailHeader) = HasData_MasterData

                Catch ex As Exception
                    ' A build failure leaves the row's stored status unchanged.
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)
                End Try
            Next

            ' Send email
            Dim fileCount As Integer = 0 ' number of attachments to send; if fileCount > 0 attachments were found and an email is sent, else no email needs to be sent

            ' zipName starts empty and is handed to CreateZipBySize together with fileCount. After
            ' that call, zipName is the prefix used to list this run's zip files, and fileCount
            ' decides whether anything is sent.
            Dim zipName As String = ""
            If reportEmailSendList.Count > 0 Then

                ' Called only when at least one report was built. If fileCount stays 0, nothing is
                ' sent and no built row gets a status.
                CreateZipBySize(paramCustomFilePath, zipName, fileCount, reportEmailSendList)

                If fileCount > 0 Then

                    Dim zipFileName As String = ""
                        ' Counts zips for the log only. It rises after a successful send, so after
                        ' a failed zip the next log line shows the same number.
                        Dim zipFileCount As Integer = 1

                        ' The files are sorted by the number left after zipName is removed, not by
                        ' text. For prefix X, the files X1.zip, X10.zip and X2.zip sort as 1, 2,
                        ' 10, where text order would give 1, 10, 2. A remainder that is not a
                        ' number parses as 0 and sorts first.
                        Dim files = Directory.GetFiles(paramCustomFilePath, zipName & "*.zip").OrderBy(Function(f)
                                                                                                              Dim fileNumber As Integer = 0
                                                                                                              Integer.TryParse(Path.GetFileNameWithoutExtension(f).Replace(zipName, ""), fileNumber)
                                                                                                              Return fileNumber
                                                                                                          End Function) ' get number of zip file in a folder. Once enumerate out it will become list 
                        ' totalFile feeds only the progress log line.
                        Dim totalFile As Integer = files.Count()

                        Dim curSendAttReportEMailSendList As List(Of SmartEInvoiceEmailScheduleHeader) ' list all file belong for a particular attachment zip file
                        For Each file As String In files
                            ' Each header's AttachmentZipFileName must hold the same full path
                            ' form that Directory.GetFiles returns. Otherwise this match finds
                            ' nothing and no detail row of that zip gets a status written.
                            curSendAttReportEMailSendList = reportEmailSendList.Where(Function(x) x.AttachmentZipFileName = file).ToList() ' get the report email send list according to current file name 
                            ' Set before the Try, so the catch can find the failing zip's rows by
                            ' this path.
                            zipFileName = file ' late pass to Email Send, this is the complete pathfile                         
                            ' Becomes True right after DoReport_SendEmail returns. The catch uses
                            ' it so that, if the email went out but a later status save throws,
                            ' the rows of this zip are not marked FAILED.
                            Dim isZipEmailSent As Boolean = False
                            Try

                            ' Joins the distinct document dates of the rows in this zip, sorted
                            ' and formatted yyyyMMdd with "_" between them. Two receipts on one
                            ' day and one on another give two date parts.
                            Dim strEInvoiceDateConcat As String = String.Join("_", curSendAttReportEMailSendList.Select(Function(x) x.EInvoiceDate.ToString("yyyyMMdd")).Distinct().OrderBy(Function(x) x))

                            ' When no header matches this file, both flags keep their values from
                            ' the previous zip or from the last built row.
                            If curSendAttReportEMailSendList.Count > 0 Then
                                EnableEmailSendWithEmptyData = curSendAttReportEMailSendList.Any(Function(x) enableByHeader(x))
                                HasData_MasterData = curSendAttReportEMailSendList.Any(Function(x) hasDataByHeader(x))
                            End If

                            DoAddLog(String.Format("  Sending email [{0}/{1}...", zipFileCount, totalFile))
                            ' Recipients and message settings for every zip come from the first
                            ' header built in this run, reportEmailSendList(0), not from the
                            ' headers of the current zip. The open cn is passed here, not
                            ' FmyConnection, which DoSyncData has already closed.
                            Dim reportEmailSend As New SmartEInvoiceEmailScheduleManager(reportEmailSendList(0), cn)
                            ' Both custom script flags are turned on for the sending manager. This
                            ' method runs only when ConsolidateEmail parsed as True from the
                            ' custom script.
                            reportEmailSend.IsCustomScript = True
                            reportEmailSend.IsCustomScriptEnableConsoEmail = True
                            ' Gives the manager the joined date text for this zip's email.
                            reportEmailSend.strEInvoiceDateConcat = strEInvoiceDateConcat
                            ' True marks a consolidated send, and zipFileName gives the full path
                            ' of this zip as the attachment.
                            reportEmailSend.DoReport_SendEmail(EnableEmailSendWithEmptyData, HasData_MasterData, True, zipFileName)
                            isZipEmailSent = True
                            zipFileCount += 1

                            DoAddLog("  Saving record state...")

                            ' Save record state
                            For Each rowSend As SmartEInvoiceEmailScheduleHeader In curSendAttReportEMailSendList
                                Dim dtEIDocHeader As New DataTable
                                Dim StrSQL_EIDocHeader As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                                Using da As New SqlClient.SqlDataAdapter(StrSQL_EIDocHeader, cn)
                                    With da
                                        .SelectCommand.CommandType = CommandType.Text
                                        .SelectCommand.CommandTimeout = 600
                                        .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", rowSend.AcEInvoiceEmailScheduleMID)
                                        .SelectCommand.Parameters.AddWithValue("ItemNo", rowSend.ItemNo)
                                        Dim dbEIDocHeader As New SqlClient.SqlCommandBuilder(da)
                                        .Fill(dtEIDocHeader)
                                        If dtEIDocHeader.Rows.Count > 0 Then
                                            With dtEIDocHeader.Rows(0)
                                                If rowSend.FileNameAttachment IsNot Nothing Then
                                                    If rowSend.FileNameAttachment.Length > 100 Then
                                                        .Item("FileNameAttachment") = rowSend.FileNameAttachment.Substring(0, 100)
                                                    Else
                                                        .Item("FileNameAttachment") = rowSend.FileNameAttachment
                                                    End If
                                                End If
                                                .Item("EmailSubject") = rowSend.EmailSubject
                                                .Item("EmailMessageBodyMode") = rowSend.EmailMessageBodyMode
                                                .Item("EmailMessageBodyPlainText") = rowSend.EmailMessageBodyPlainText
                                                .Item("EmailMessageBodyHTML") = rowSend.EmailMessageBodyHTML
                                                .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                                                .Item("EmailProcessBy") = FProcessBy
                                                If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                                Else
                                                    .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                                End If
                                                ' These three times come from the single start
                                                ' captured before the build phase, so every row in
                                                ' every zip shares them. EmailSendEndDate is taken
                                                ' per row.
                                                .Item("EmailProcessDate") = EmailProcessDateTimeStart.Date
                                                .Item("EmailProcessDateTime") = EmailProcessDateTimeStart
                                                .Item("EmailSendStartDate") = EmailProcessDateTimeStart
                                                .Item("EmailSendEndDate") = Now
                                                ' The log text comes from the zip-level flags, so
                                                ' all rows in one zip get the same text. For
                                                ' example, if any row in the zip had MasterData
                                                ' rows, every row reads "Email sent successfully."
                                                If EnableEmailSendWithEmptyData Then
                                                    .Item("EmailProcessLog") = "Email sent successfully."
                                                ElseIf HasData_MasterData Then
                                                    .Item("EmailProcessLog") = "Email sent successfully."
                                                Else
                                                    .Item("EmailProcessLog") = "No email sent due to empty data."
                                                End If
                                                .Item("EmailRetrySendCount") = 0
                                                .Item("AcEmailBatchID") = rowSend.FileBatchID
                                            End With
                                            da.Update(dtEIDocHeader)
                                        End If

                                    End With
                                End Using
                            Next

                    Catch ex As Exception
                        ' A failure for one zip is caught here, so the loop goes on to the next
                        ' zip.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine(ex.Message)

                        ' Selects the failing zip's rows only when its email was not sent. Once
                        ' isZipEmailSent is True, the list is empty: rows already stamped SUCCESS
                        ' keep that status, and the other rows in the zip keep their stored
                        ' status.
                        Dim failedReportEmailSendList As List(Of SmartEInvoiceEmailScheduleHeader) = reportEmailSendList.Where(Function(x) Not isZipEmailSent AndAlso x.AttachmentZipFileName = zipFileName).ToList()
                        For Each rowFailed As SmartEInvoiceEmailScheduleHeader In failedReportEmailSendList
                            Dim dtEIDocHeader As New DataTable
                            Dim StrSQL_EIDocHeader As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                            Using da As New SqlClient.SqlDataAdapter(StrSQL_EIDocHeader, cn)
                                With da
                                    .SelectCommand.CommandType = CommandType.Text
                                    .SelectCommand.CommandTimeout = 600
                                    .SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", rowFailed.AcEInvoiceEmailScheduleMID)
                                    .SelectCommand.Parameters.AddWithValue("ItemNo", rowFailed.ItemNo)
                                    Dim dbEIDocHeader As New SqlClient.SqlCommandBuilder(da)
                                    .Fill(dtEIDocHeader)
                                    If dtEIDocHeader.Rows.Count > 0 Then
                                        With dtEIDocHeader.Rows(0)
                                            If rowFailed.FileNameAttachment IsNot Nothing Then
                                                If rowFailed.FileNameAttachment.Length > 100 Then
                                                    .Item("FileNameAttachment") = rowFailed.FileNameAttachment.Substring(0, 100)
                                                Else
                                                    .Item("FileNameAttachment") = rowFailed.FileNameAttachment
                                                End If
                                            End If
                                            .Item("EmailSubject") = rowFailed.EmailSubject
                                            .Item("EmailMessageBodyMode") = rowFailed.EmailMessageBodyMode
                                            .Item("EmailMessageBodyPlainText") = rowFailed.EmailMessageBodyPlainText
                                            .Item("EmailMessageBodyHTML") = rowFailed.EmailMessageBodyHTML
                                            .Item("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                                            .Item("EmailProcessBy") = FProcessBy
                                            If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                                                .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                                            Else
                                                .Item("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                                            End If
                                            .Item("EmailProcessDate") = EmailProcessDateTimeStart.Date
                                            .Item("EmailProcessDateTime") = EmailProcessDateTimeStart
                                            .Item("EmailSendStartDate") = EmailProcessDateTimeStart
                                            .Item("EmailSendEndDate") = Now
                                            .Item("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                                            ' As in the single-send path, a DBNull stored count
                                            ' makes this throw. That exception leaves the catch
                                            ' and reaches the outer catch, which ends the
                                            ' remaining zips.
                                            .Item("EmailRetrySendCount") = Convert.ToInt32(.Item("EmailRetrySendCount")) + 1
                                            .Item("AcEmailBatchID") = rowFailed.FileBatchID
                                        End With
                                        da.Update(dtEIDocHeader)
                                    End If

                                End With
                            End Using
                        Next
                    End Try
                        Next
                        ' Logged once, after every zip has been tried.
                        DoAddLog("  Process completed.")
                End If
            End If
        Catch ex As Exception
            ' Catches failures of the pending-row query, of the build-phase reads outside the
            ' per-row Try, of CreateZipBySize and of the zip listing, and marks the sync Failed.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed
        Finally
            cn.Close()
            lblProgress.Text = "-"
        End Try

        Return result

    End Function


    ''' <summary>
    ''' Schedules one receipt email per new document for each active task, saving its master, detail
    ''' and report query rows. It then closes FmyConnection and sends the pending emails,
    ''' consolidated into zips when the custom script enables ConsolidateEmail.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        MyBase.DoSyncData()

        ' Opens a connection of its own for this run, replacing the one created with the field.
        ' The task and document selection queries run on it.
        FmyConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            ' A failure to open is logged here, and the run goes on with FmyConnection as it is.
            FmyConnection.Open()
        Catch exOpen As Exception
            SyncErrorLog.AppendLine(exOpen.Message)
        End Try

        ' The start time as text with milliseconds. It is passed only to AddToTaskLog in the error
        ' path.
        Dim SchedStartExecuteDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim TaskSeqNo As Integer = 1
        Dim TaskHasError As Boolean = False
        Dim TaskErrorLog As String = String.Empty
        ' Start and end are both taken now. The end is taken again in the catch before logging, so
        ' the logged duration covers scheduling up to the failure.
        Dim SchedStartDateTime As DateTime = Now
        Dim SchedEndDateTime As DateTime = Now

        ' Without a custom script these defaults hold: one email per pending row, recipients from
        ' the buyer field, the default file name, and no run folder.
        Dim IsCustomScriptEnableConsoEmail As Boolean = False
        Dim IsCustomizeMailTo As Boolean = False
        Dim CustomizeMailTo As String = ""
        Dim CustomFileName As String = ""
        Dim CustomFilePath As String = Nothing

        Dim isCustomEmailTask As Boolean = False

        pbarMaster.Properties.Maximum = 0
        pbarMaster.Position = 0

        Dim Obj As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try

            ' Any non-empty CustomScript marks this a custom email task and builds CustomFilePath,
            ' even when ConsolidateEmail is false. Only consolidated mode uses that path.
            If String.IsNullOrEmpty(CustomScript) = False Then
                ' TryParse leaves False when the tag is missing or its text is not a Boolean.
                Boolean.TryParse(GetXmlValue(CustomScript, "ConsolidateEmail"), IsCustomScriptEnableConsoEmail)
                Boolean.TryParse(GetXmlValue(CustomScript, "IsCustomize_MailTo"), IsCustomizeMailTo)
                ' Customize_MailTo is read whatever IsCustomize_MailTo holds, but it is used only
                ' when that flag parsed as True.
                CustomizeMailTo = GetXmlValue(CustomScript, "Customize_MailTo")
                CustomFileName = GetXmlValue(CustomScript, "CustomFileName")
                ' Consolidated mode writes every PDF of this run into a fresh folder named with
                ' the run time down to the second, yyyyMMddHHmmss. The zip step then sees only
                ' this run's files.
                CustomFilePath = $"{String.Format("{0}\Email\Schedule\EInvoice\{1}", Application.StartupPath(), FReportObjectID)}\{Now.ToString("yyyyMMddHHmmss")}"
                isCustomEmailTask = True
            End If

            ' The task query and the document query below both receive this run's
            ' AcEInvoiceTaskMID, FDocumentType, company and last sync date.
            Dim cmd As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")
            cmd.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
            cmd.SetParameter("DocumentType", FDocumentType, True)
            cmd.SetParameter("AcCompanyID", AcCompanyID, True)
            ' The last sync date bounds which documents count as new for this task.
            cmd.SetParameter("LastSyncDate", GetLastSyncDateByType())
            ' One row per email task. Its settings, CC and BCC, and message texts are copied onto
            ' every document scheduled for that task.
            Dim dt As DataTable = cmd.ExecuteDataTable(FmyConnection)

            Dim schedTaskCount As Integer = 0
            Dim schedTaskTotalCount As Integer = dt.Rows.Count

            For Each dr As DataRow In dt.Rows
                schedTaskCount += 1

                Dim AcEInvoiceEmailMID As String = dr("AcEInvoiceEmailMID").ToString
                ' This local holds the task row's value and hides the property inside the loop. It
                ' is the value the master row stores.
                Dim AcEInvoiceTaskMID As String = dr("AcEInvoiceTaskMID").ToString
                ' The project ID always comes from this task object, not from the task row.
                Dim AcEInvoiceProjectMID As String = Me.AcEInvoiceProjectMID
                Dim AcCompanyEmailSettingID As String = dr("AcCompanyEmailSettingID").ToString
                Dim AcCompanyEmailMessageID As String = dr("AcCompanyEmailMessageID").ToString
                ' Email_TO is reassigned for every document in both branches below, so no
                ' recipient list carries over from the previous document.
                Dim Email_TO As String = String.Empty
                Dim Email_CC As String = dr("Email_CC").ToString
                Dim Email_BCC As String = dr("Email_BCC").ToString
                Dim AcObjectID As String = dr("AcObjectID").ToString
                Dim AcReportFormatID As String = dr("AcReportFormatID").ToString
                Dim ReportTitle As String = dr("ReportTitle").ToString
                ' Today has no time part, so the detail row's ScheduleDate and ScheduleDateTime
                ' both become midnight of the run date.
                Dim ScheduleDateFrom As Date = Today
                Dim ScheduleDateTo As Date = Today
                Dim AcUserID As String = dr("AcUserID").ToString
                Dim ProcessBy As String = FProcessBy
                ' Declared once per task row, so every document scheduled for the same task shares
                ' this CreateDate and EditDate.
                Dim ProcessDateTime As Date = Now
                Dim EmailSubject As String = dr("EmailSubject").ToString
                Dim EmailMessageBodyMode As String = dr("EmailMessageBodyMode").ToString
                Dim EmailMessageBodyPlainText As String = dr("EmailMessageBodyPlainText").ToString
                Dim EmailMessageBodyHTML As String = dr("EmailMessageBodyHTML").ToString

                lblProgress.Text = String.Format("Process activate tasks:  {0}...[{1}/{2}]", AcEInvoiceTaskMID, schedTaskCount.ToString, schedTaskTotalCount.ToString)
                DoAddLog(lblProgress.Text)

                Dim strczsql As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t, @IsCustomEmailTask#s")
                ' Me. is required here. The outer loop declares a local AcEInvoiceTaskMID from the
                ' task row, which shadows the property inside this block.
                strczsql.SetParameter("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString, True)
                strczsql.SetParameter("DocumentType", FDocumentType, True)
                strczsql.SetParameter("AcEInvoiceEmailMID", AcEInvoiceEmailMID, True)
                strczsql.SetParameter("AcCompanyID", AcCompanyID, True)
                strczsql.SetParameter("LastSyncDate", GetLastSyncDateByType())
                ' Sends "Y" whenever a custom script is present.
                strczsql.SetParameter("IsCustomEmailTask", IIf(isCustomEmailTask, "Y", "N"))
                ' Each returned row becomes one master, one detail and that detail's query rows.
                Dim dtDetail As DataTable = strczsql.ExecuteDataTable(FmyConnection)

                Dim drczCount As Integer = 0
                Dim drczTotalCount As Integer = dtDetail.Rows.Count

                ' The bar is reset for each task and counts that task's documents.
                pbarMaster.Properties.Maximum = drczTotalCount
                pbarMaster.Position = 0

                Application.DoEvents()

                For Each dr2 As DataRow In dtDetail.Rows
                    drczCount += 1

                    Dim DocumentSource As String = dr2("DocumentSource").ToString()
                    Dim DocumentType As String = dr2("DocumentType").ToString()
                    Dim DocumentNumber As String = dr2("DocumentNumber").ToString()
                    Dim AcLocationID As String = dr2("AcLocationID").ToString()
                    ' A DBNull DocumentDate makes Convert.ToDateTime throw into the outer catch,
                    ' which ends scheduling for the rest of the run.
                    Dim DocumentDate As DateTime = Convert.ToDateTime(dr2("DocumentDate"))
                    Dim DocumentCardID As String = dr2("DocumentCardID").ToString()
                    Dim ReferenceNumber As String = dr2("ReferenceNumber").ToString()

                    ' With the override on, every document of the run is addressed to the same
                    ' CustomizeMailTo text, whatever the buyer addresses are.
                    If IsCustomizeMailTo Then
                        Email_TO = CustomizeMailTo
                    Else
                        ' Buyer addresses may be separated by commas or semicolons. Each is
                        ' trimmed, empty entries are dropped, and the rest are joined with commas,
                        ' so "A; B,," becomes "A,B" and an empty field gives an empty Email_TO.
                        Dim arrBuyerEmail() As String = dr2("EInvoiceRegEmail_Buyer").ToString().Split(","c, ";"c)
                        Dim arrBuyerEmail_TO() = arrBuyerEmail.Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToArray()
                        Email_TO = String.Join(",", arrBuyerEmail_TO)
                    End If

                    lblProgress.Text = String.Format("  Generate scheduled email for Document: {0}...[{1}/{2}]", DocumentNumber, drczCount.ToString, drczTotalCount.ToString)
                    DoAddLog(lblProgress.Text)

                    pbarMaster.Position += 1
                    Application.DoEvents()

                    ' Process insert into AcEInvoiceEmailScheduleM
                    Dim dr_AcEInvoiceEmailScheduleM As New AcEInvoiceEmailScheduleM
                    With dr_AcEInvoiceEmailScheduleM
                        ' Each document gets a new GUID, which the detail and every query row take
                        ' as their AcEInvoiceEmailScheduleMID.
                        .AcEInvoiceEmailScheduleMID = Guid.NewGuid.ToString
                        ' AcEInvoiceEmailMID is the task's value read above, which also selects
                        ' the documents.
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
                        ' New masters are always stored as active.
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


                    Dim listScheduleD As New List(Of AcEInvoiceEmailScheduleD)
                    Dim AcEInvoiceEmailScheduleD As New AcEInvoiceEmailScheduleD              'EMAIL ATTACHMENT

                    ' This is the default folder. In consolidated mode it is replaced by
                    ' CustomFilePath, so all files of the run share one folder for zipping.
                    Dim strAttachmentFilePath As String = String.Format("{0}\Email\Schedule\EInvoice\{1}", Application.StartupPath(), FReportObjectID)

                    Dim strAttachmentFileExt As String = ".pdf"
                    Dim strAttachmentFileName As String = String.Empty

                    ' Without a custom file name template, the attachment name is ReportTitle, with
                    ' the document number added in consolidated mode.
                    If String.IsNullOrEmpty(CustomFileName) Then
                        ' With ReportTitle T and DocumentNumber 42, consolidated mode uses "T_42"
                        ' and other modes use "T", before DoFileNameAutoCorrection. Outside
                        ' consolidated mode, every document therefore gets the same name in the
                        ' same folder.
                        strAttachmentFileName = SmartLib.DoFileNameAutoCorrection(If(IsCustomScriptEnableConsoEmail, String.Format("{0}_{1}", ReportTitle, DocumentNumber), ReportTitle))
                    Else
                        ' DoFileNameByMergeToken merges the template with the document type and
                        ' number. The result is then auto-corrected like the default name.
                        strAttachmentFileName = SmartLib.DoFileNameAutoCorrection(DoFileNameByMergeToken(DocumentType, DocumentNumber, CustomFileName))
                    End If

                    If IsCustomScriptEnableConsoEmail Then
                        strAttachmentFilePath = CustomFilePath
                    End If

                    Dim strAttachmentFile_FullPathAndFileName As String = $"{strAttachmentFilePath}\{strAttachmentFileName}{strAttachmentFileExt}"

                    ' In a consolidated run, the first document creates the timestamped folder and
                    ' later documents find it present.
                    If Not Directory.Exists(strAttachmentFilePath) Then
                        Directory.CreateDirectory(strAttachmentFilePath)
                    End If

                    With AcEInvoiceEmailScheduleD
                        .AcEInvoiceEmailScheduleDID = Guid.NewGuid.ToString
                        .AcEInvoiceEmailScheduleMID = dr_AcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                        ' Each master has exactly one detail with ItemNo 1. The send step looks
                        ' rows up by schedule ID and ItemNo.
                        .ItemNo = 1
                        .ItemDisplaySeq = 1
                        .AcCompanyID = dr_AcEInvoiceEmailScheduleM.AcCompanyID
                        .ScheduleDate = dr_AcEInvoiceEmailScheduleM.ScheduleDateFrom
                        .ScheduleDateTime = dr_AcEInvoiceEmailScheduleM.ScheduleDateFrom
                        .Report_AsAtDate = DocumentDate
                        ' The report covers the single document date, which becomes DateFrom,
                        ' DateTo and the as-at date of every data source.
                        .Report_DateFrom = DocumentDate
                        .Report_DateTo = DocumentDate
                        .FileAttachment = Nothing
                        ' The stored name includes ".pdf". The consolidated build reads it back
                        ' from the pending row as the output file name.
                        .FileNameAttachment = $"{strAttachmentFileName}{strAttachmentFileExt}"
                        .FileIsPasswordProtected = "N"
                        .FilePassword = String.Empty
                        .EmailSubject = EmailSubject
                        .EmailMessageBodyMode = EmailMessageBodyMode
                        .EmailMessageBodyPlainText = EmailMessageBodyPlainText
                        .EmailMessageBodyHTML = EmailMessageBodyHTML
                        ' New detail rows start as SCHEDULED with empty process fields and a zero
                        ' retry count. The send steps overwrite these fields.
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
                        .CreateBy = dr_AcEInvoiceEmailScheduleM.CreateBy
                        .CreateDate = dr_AcEInvoiceEmailScheduleM.CreateDate
                        .EditBy = dr_AcEInvoiceEmailScheduleM.EditBy
                        .EditDate = dr_AcEInvoiceEmailScheduleM.EditDate
                        .Stamp = dr_AcEInvoiceEmailScheduleM.Stamp
                        ' Stored as "N", so the send step treats empty-data sending as off for
                        ' these rows.
                        .EnableEmailSendWithEmptyData = "N"
                    End With
                    listScheduleD.Add(AcEInvoiceEmailScheduleD)

                    Dim listScheduleDReportQuery As New List(Of AcEInvoiceEmailScheduleDReportQuery)
                    ' Builds this detail's query rows into the new list before saving, so all
                    ' three inserts go into one DoSaveToDatabase call.
                    DoGenerate_AcEInvoiceEmailScheduleDReportQuery(listScheduleDReportQuery, AcEInvoiceEmailScheduleD, dr_AcEInvoiceEmailScheduleM)

                    Dim err As String = String.Empty
                    ' A save failure throws into the outer catch, which ends scheduling for all
                    ' remaining documents and tasks of this run. Documents saved before it stay in
                    ' the database.
                    If DoSaveToDatabase(dr_AcEInvoiceEmailScheduleM, listScheduleD, listScheduleDReportQuery, err) = False Then
                        Throw New Exception("Failed to save to database. " & err)
                    Else
                        lblProgress.Text = String.Format("    Generated scheduled email for Document saved to database.")
                        DoAddLog(lblProgress.Text)
                    End If
                Next
            Next

            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0

            lblProgress.Text = "Process completed."

            Application.DoEvents()

            SyncStatus = SyncStatusEnum.Success

        Catch ex As Exception
            TaskHasError = False
            TaskErrorLog = ex.Message
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SyncStatusEnum.Failed

            Application.DoEvents()

            SchedEndDateTime = Now
            ' Only this error path writes a task log entry. A run that finishes scheduling writes
            ' none in this method.
            AddToTaskLog(SchedStartExecuteDateTime, TaskSeqNo, TaskHasError, TaskErrorLog, String.Empty, String.Empty, String.Empty, String.Empty, 0 _
                         , String.Empty, String.Empty, SchedStartDateTime, SchedEndDateTime, Convert.ToInt64((SchedEndDateTime - SchedStartDateTime).TotalMilliseconds))

        End Try

        ' Any error from Close is ignored, so sending still starts.
        Try
            ' The send methods open their own connection, so FmyConnection is closed before
            ' sending starts.
            FmyConnection.Close()
        Catch exEx As Exception

        End Try

        ' Sending always runs after scheduling, even when scheduling ended in the catch above.
        ' Rows saved earlier in this run and older pending rows are still picked up.
        If IsCustomScriptEnableConsoEmail Then
            ' CustomFilePath is set only when a custom script is present, which is also the only
            ' way IsCustomScriptEnableConsoEmail can be True.
            DoSendScheduledEInvoiceEmail_Consolidated(CustomFilePath)
        Else
            DoSendScheduledEInvoiceEmail()
        End If

    End Sub


End Class

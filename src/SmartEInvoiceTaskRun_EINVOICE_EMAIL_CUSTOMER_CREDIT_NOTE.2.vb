' Turns customer credit notes chosen for e-invoice emailing into scheduled email records, then
' sends every schedule that is pending. DoSyncData first runs the base sync. It then reads each
' selected email task and that task's documents, and builds one schedule header and one detail
' item per document. For each detail it asks DoGenerate_AcEInvoiceEmailScheduleDReportQuery for
' the report queries the emailed report will need, and DoSaveToDatabase inserts all three record
' sets. After generation ends, DoSendScheduledEInvoiceEmail loads the pending schedules, runs
' their stored queries, builds and sends each report, and writes the outcome back onto the detail
' row. The class-level connection serves only the generation phase and is closed before sending,
' which opens its own connection.
Imports System.Text
Imports DevExpress.XtraEditors
Imports FlexCel.Core
Imports System.Data.SqlClient
Imports DevExpress.XtraRichEdit.Import.Html

''' <summary>
''' Task runner for the EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE task. The base class supplies the
''' connection settings, company, project, progress controls, logging and sync status that every
''' method here reads or sets.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE
    Inherits SmartEInvoiceTaskBase

    ''' <summary>
    ''' Used only by DoSyncData. It is replaced with a fresh connection on each run, opened before
    ''' the task and document queries, and closed before the send phase starts.
    ''' </summary>
    Dim FmyConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Name of the parameter table inside the serialized report dataset, and the DataSourceName of
    ''' the first report query record. The send loop skips any data source named "ReportParams" when
    ''' it runs queries, which is this same value.
    ''' </summary>
    Dim FTableReportParams As String = "ReportParams"
    ''' <summary>
    ''' Name of the table that holds one row per registered report data source, before those rows
    ''' are copied into report query records.
    ''' </summary>
    Dim FTableReportDataSource As String = "ReportDataSource"
    ''' <summary>
    ''' Report object key. It is used to look up custom stored procedure names and custom data
    ''' sources, and it forms the last folder of the report output path.
    ''' </summary>
    Dim FReportObjectID As String = "ims71360AcCusCreditNoteM"
    ''' <summary>
    ''' Written to CreateBy and EditBy of every generated schedule, and to EmailProcessBy whenever a
    ''' send outcome is recorded.
    ''' </summary>
    Dim FProcessBy As String = "PROCESS MANAGER"
    ''' <summary>
    ''' Passed both to the task and document selection and to the pending-email query, so this
    ''' runner generates and sends schedules of this document type only.
    ''' </summary>
    Dim FDocumentType As String = "Customer Credit Note"

    ''' <summary>
    ''' Adds nothing of its own to the base run. This task's work is in the DoSyncData override
    ''' below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' Tags the runner with its task enum value. DoSyncData and DoSendScheduledEInvoiceEmail
        ' send that value to the database as text through AcEInvoiceTaskMID.ToString.
        AcEInvoiceTaskMID = SmartEInvoiceTaskBase.SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE
    End Sub

#Region "Save to database"
    ''' <summary>
    ''' Inserts one schedule header, its detail rows and their report query rows. It returns True
    ''' when all three updates complete. Any exception is caught, its message is copied into
    ''' paramError and False is returned, which DoSyncData turns into an exception that stops
    ''' generation.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM,
                                            ByRef paramMyAcEInvoiceEmailScheduleD As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD),
                                            ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery),
                                            ByRef paramError As String) As Boolean
        DoSaveToDatabase = False
        Try
            Dim mySQL As String
            Dim mySQLDetails As String
            Dim mySQLDetailsReportQuery As String

            ' The always-false WHERE returns no rows but still gives Fill each table's full column
            ' schema. New rows can then be built by column name, and the command builders can
            ' derive INSERT commands from the same SELECT.
            mySQL = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
            mySQLDetails = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
            mySQLDetailsReportQuery = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"

            ' The Using block disposes the connection. It is never opened here, so each adapter
            ' opens and closes it on its own for every Fill and Update.
            Using myConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                Dim mySQLHeaderDA As New SqlClient.SqlDataAdapter(mySQL, myConnection)
                Dim mySQLHeaderDACB As New SqlClient.SqlCommandBuilder(mySQLHeaderDA)

                Dim mySQLDetailsDA As New SqlClient.SqlDataAdapter(mySQLDetails, myConnection)
                Dim mySQLDetailsDACB As New SqlClient.SqlCommandBuilder(mySQLDetailsDA)

                Dim mySQLDetailsReportQueryDA As New SqlClient.SqlDataAdapter(mySQLDetailsReportQuery, myConnection)
                Dim mySQLDetailsReportQueryDACB As New SqlClient.SqlCommandBuilder(mySQLDetailsReportQueryDA)

                ' Each Fill only loads columns, so all three tables start empty and every row
                ' added below is an insert.
                Dim dtM As New DataTable("AcEInvoiceEmailScheduleM")
                mySQLHeaderDA.Fill(dtM)

                Dim dtD As New DataTable("AcEInvoiceEmailScheduleD")
                mySQLDetailsDA.Fill(dtD)

                Dim dtDReportQuery As New DataTable("AcEInvoiceEmailScheduleDReportQuery")
                mySQLDetailsReportQueryDA.Fill(dtDReportQuery)

                ' Every header column is copied straight from the model. A column name missing
                ' from the table makes the indexer throw, and the save ends with False.
                Dim drM As DataRow = dtM.NewRow()
                drM("AcEInvoiceEmailScheduleMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                drM("AcEInvoiceEmailMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailMID
                drM("AcEInvoiceTaskMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceTaskMID
                drM("AcEInvoiceProjectMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceProjectMID
                drM("AcLocationID") = paramMyAcEInvoiceEmailScheduleM.AcLocationID
                drM("DocumentSource") = paramMyAcEInvoiceEmailScheduleM.DocumentSource
                drM("DocumentType") = paramMyAcEInvoiceEmailScheduleM.DocumentType
                drM("DocumentDate") = paramMyAcEInvoiceEmailScheduleM.DocumentDate
                drM("DocumentCardID") = paramMyAcEInvoiceEmailScheduleM.DocumentCardID
                drM("DocumentNumber") = paramMyAcEInvoiceEmailScheduleM.DocumentNumber
                drM("ReferenceNumber") = paramMyAcEInvoiceEmailScheduleM.ReferenceNumber
                drM("IsActive") = paramMyAcEInvoiceEmailScheduleM.IsActive

                drM("AcCompanyID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyID
                drM("AcCompanyEmailSettingID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailSettingID
                drM("AcCompanyEmailMessageID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailMessageID

                drM("Email_TO") = paramMyAcEInvoiceEmailScheduleM.Email_TO
                drM("Email_CC") = paramMyAcEInvoiceEmailScheduleM.Email_CC
                drM("Email_BCC") = paramMyAcEInvoiceEmailScheduleM.Email_BCC

                drM("AcObjectID") = paramMyAcEInvoiceEmailScheduleM.AcObjectID
                drM("AcReportFormatID") = paramMyAcEInvoiceEmailScheduleM.AcReportFormatID
                drM("ScheduleDateFrom") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateFrom
                drM("ScheduleDateTo") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateTo

                drM("AcUserID") = paramMyAcEInvoiceEmailScheduleM.AcUserID

                drM("CreateBy") = paramMyAcEInvoiceEmailScheduleM.CreateBy
                drM("CreateDate") = paramMyAcEInvoiceEmailScheduleM.CreateDate
                drM("EditBy") = paramMyAcEInvoiceEmailScheduleM.EditBy
                drM("EditDate") = paramMyAcEInvoiceEmailScheduleM.EditDate
                drM("Stamp") = paramMyAcEInvoiceEmailScheduleM.Stamp

                ' The header row is added before any detail, so a failure while building details
                ' still leaves nothing written: no Update has run yet.
                dtM.Rows.Add(drM)

                ' One row per detail model. DoSyncData always passes a list holding exactly one
                ' detail item per header.
                For Each myItem In paramMyAcEInvoiceEmailScheduleD
                    Dim drD As DataRow = dtD.NewRow()
                    drD("AcEInvoiceEmailScheduleDID") = myItem.AcEInvoiceEmailScheduleDID
                    drD("AcEInvoiceEmailScheduleMID") = myItem.AcEInvoiceEmailScheduleMID
                    drD("ItemNo") = myItem.ItemNo
                    drD("ItemDisplaySeq") = myItem.ItemDisplaySeq

                    drD("AcCompanyID") = myItem.AcCompanyID

                    drD("ScheduleDate") = myItem.ScheduleDate
                    drD("ScheduleDateTime") = myItem.ScheduleDateTime

                    drD("Report_AsAtDate") = myItem.Report_AsAtDate
                    drD("Report_DateFrom") = myItem.Report_DateFrom
                    drD("Report_DateTo") = myItem.Report_DateTo

                    ' The attachment bytes, the message file and all process timestamps are stored
                    ' as NULL whatever the model holds, so a new detail row starts with no file
                    ' and no send history.
                    drD("FileAttachment") = DBNull.Value
                    drD("FileNameAttachment") = myItem.FileNameAttachment
                    drD("FileIsPasswordProtected") = myItem.FileIsPasswordProtected
                    drD("FilePassword") = myItem.FilePassword

                    drD("EmailSubject") = myItem.EmailSubject
                    drD("EmailMessageBodyMode") = myItem.EmailMessageBodyMode
                    drD("EmailMessageBodyPlainText") = myItem.EmailMessageBodyPlainText
                    drD("EmailMessageBodyHTML") = myItem.EmailMessageBodyHTML

                    drD("EmailProcessStatus") = myItem.EmailProcessStatus
                    drD("EmailProcessBy") = myItem.EmailProcessBy
                    drD("EmailProcessMethod") = myItem.EmailProcessMethod

                    drD("EmailProcessDate") = DBNull.Value
                    drD("EmailProcessDateTime") = DBNull.Value
                    drD("EmailSendStartDate") = DBNull.Value
                    drD("EmailSendEndDate") = DBNull.Value

                    ' Process log, retry count and batch ID come from the model, which DoSyncData
                    ' sets to an empty log, 0 retries and an empty batch ID.
                    drD("EmailProcessLog") = myItem.EmailProcessLog
                    drD("EmailMessageFile") = DBNull.Value
                    drD("EmailRetrySendCount") = myItem.EmailRetrySendCount
                    drD("AcEmailBatchID") = myItem.AcEmailBatchID

                    drD("CreateBy") = myItem.CreateBy
                    drD("CreateDate") = myItem.CreateDate
                    drD("EditBy") = myItem.EditBy
                    drD("EditDate") = myItem.EditDate
                    drD("Stamp") = myItem.Stamp
                    drD("EnableEmailSendWithEmptyData") = myItem.EnableEmailSendWithEmptyData

                    dtD.Rows.Add(drD)
                Next

                ' Report query rows link back only through the header ID and the detail ItemNo.
                ' One row holds the serialized ReportParams dataset and the others hold the
                ' registered data source queries.
                For Each myItemReportQuery In paramMyAcEInvoiceEmailScheduleDReportQuery
                    Dim mydrReportQuery As DataRow = dtDReportQuery.NewRow()
                    mydrReportQuery("AcEInvoiceEmailScheduleDReportQueryID") = myItemReportQuery.AcEInvoiceEmailScheduleDReportQueryID
                    mydrReportQuery("AcEInvoiceEmailScheduleMID") = myItemReportQuery.AcEInvoiceEmailScheduleMID
                    mydrReportQuery("ItemNo") = myItemReportQuery.ItemNo
                    mydrReportQuery("ItemDisplaySeq") = myItemReportQuery.ItemDisplaySeq
                    mydrReportQuery("DataSourceName") = myItemReportQuery.DataSourceName
                    mydrReportQuery("DataSourceQuery") = myItemReportQuery.DataSourceQuery
                    mydrReportQuery("DataSourceQueryPartialBinded") = myItemReportQuery.DataSourceQueryPartialBinded
                    mydrReportQuery("DataSourceQueryRaw") = myItemReportQuery.DataSourceQueryRaw
                    mydrReportQuery("DataSourceObject") = myItemReportQuery.DataSourceObject

                    mydrReportQuery("AcCompanyID") = myItemReportQuery.AcCompanyID

                    mydrReportQuery("CreateBy") = myItemReportQuery.CreateBy
                    mydrReportQuery("CreateDate") = myItemReportQuery.CreateDate
                    mydrReportQuery("EditBy") = myItemReportQuery.EditBy
                    mydrReportQuery("EditDate") = myItemReportQuery.EditDate
                    mydrReportQuery("Stamp") = myItemReportQuery.Stamp

                    dtDReportQuery.Rows.Add(mydrReportQuery)
                Next
                ' Updates run in order: header, then details, then report queries. Each is a
                ' separate call with no shared transaction here, so an exception after the header
                ' insert leaves that header written while this function returns False.
                mySQLHeaderDA.Update(dtM)
                mySQLDetailsDA.Update(dtD)
                mySQLDetailsReportQueryDA.Update(dtDReportQuery)

            End Using

            ' Reached only when all three Update calls finish without an exception.
            DoSaveToDatabase = True

        Catch ex As Exception
            ' Only the message text is kept for the caller, who prefixes it before throwing.
            paramError = ex.Message
            DoSaveToDatabase = False
        End Try
    End Function

    ''' <summary>
    ''' Builds the report query records for one detail item. The first is a ReportParams entry
    ''' holding a compressed XML copy of the parameter dataset. It is followed by one entry per data
    ''' source, each filtering its stored procedure to this schedule's document number. Results are
    ''' appended to the list passed ByRef, which the caller then hands to DoSaveToDatabase.
    ''' </summary>
    Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery),
                                                                    paramAcEInvoiceEmailScheduleD As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD,
                                                                    paramAcEInvoiceEmailScheduleM As SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM) As Boolean
        DoGenerate_AcEInvoiceEmailScheduleDReportQuery = False

        ' The dataset that gets serialized holds two tables: the single parameter row and the data
        ' source registrations.
        Dim dsReport As New DataSet("DSReport")
        Dim dtReportParams As New DataTable(FTableReportParams)
        With dtReportParams
            .Columns.Add("FilterString", GetType(System.String))
            .Columns.Add("DateFrom", GetType(System.DateTime))
            .Columns.Add("DateTo", GetType(System.DateTime))
            .Columns.Add("IsDuplicatedCopy", GetType(System.String))
        End With
        ' The single parameter row has an empty filter, the detail's report date range, and
        ' IsDuplicatedCopy set to "N".
        Dim drReportParams As DataRow = dtReportParams.NewRow()

        drReportParams("FilterString") = String.Empty
        drReportParams("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
        drReportParams("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
        drReportParams("IsDuplicatedCopy") = "N"

        dtReportParams.Rows.Add(drReportParams)

        ' Builds a one-row SELECT that returns the parameter row's values as literals. With these
        ' four columns it yields CAST('' AS NVARCHAR(100)) AS FilterString, then DateFrom and
        ' DateTo each as CAST('yyyy-MM-dd' AS DATETIME), then CAST('N' AS NVARCHAR(100)) AS
        ' IsDuplicatedCopy, followed by FROM AcUtilDual.
        Dim mySBReportQuery As New StringBuilder
        Dim myColumnNo As Integer = 1
        Dim myCount As Integer = 0

        ' Always true here, because four columns were just added to the table.
        If drReportParams.Table.Columns.Count > 0 Then
            mySBReportQuery.AppendLine("SELECT ")

            For Each col As DataColumn In drReportParams.Table.Columns
                ' The current columns only reach the DateTime and String branches. Dates are
                ' written with their day part only, so any time of day on the report dates is left
                ' out of this query.
                If col.DataType Is GetType(DateTime) Then
                    mySBReportQuery.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(drReportParams(col)).ToString("yyyy-MM-dd"))
                ElseIf col.DataType Is GetType(Integer) Then
                    mySBReportQuery.AppendFormat("CAST('{0}' AS INTEGER)", drReportParams(col).ToString)
                ElseIf col.DataType Is GetType(Decimal) Then
                    mySBReportQuery.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", drReportParams(col).ToString)
                ElseIf col.DataType Is GetType(String) Then
                    ' String values go in between quotes as they are, so the empty filter and "N"
                    ' appear as '' and 'N' inside the CAST.
                    mySBReportQuery.AppendFormat("CAST('{0}' AS NVARCHAR(100))", drReportParams(col).ToString)
                Else
                    mySBReportQuery.AppendFormat("'{0}'", drReportParams(col).ToString)
                End If

                mySBReportQuery.Append(" AS ")
                mySBReportQuery.Append(col.ColumnName)

                ' myColumnNo starts at 1. With four columns a comma follows columns 1, 2 and 3 but
                ' not the fourth, so the select list ends cleanly before FROM.
                If myColumnNo < drReportParams.Table.Columns.Count Then
                    mySBReportQuery.Append(", ")
                End If

                mySBReportQuery.AppendLine("")

                myColumnNo = myColumnNo + 1
            Next

            ' The FROM clause is appended only inside the column check, so the query is complete
            ' only when the table has columns, as it always does here.
            mySBReportQuery.AppendLine("FROM AcUtilDual")

        End If

        ' Filled by RegisterReportDataSource. Each of its rows later becomes one report query
        ' record, in row order.
        Dim dtReportDataSource As New DataTable(FTableReportDataSource)

        With dtReportDataSource
            .Columns.Add("ItemNo", GetType(System.Int32))
            .Columns.Add("DataSourceName", GetType(System.String))
            .Columns.Add("DataSourceQuery", GetType(System.String))
            .Columns.Add("DateFrom", GetType(System.DateTime))
            .Columns.Add("DateTo", GetType(System.DateTime))
            .Columns.Add("AsAtDate", GetType(System.DateTime))
            .Columns.Add("DataSourceQueryFullBind", GetType(System.String))
            .Columns.Add("DataSourceQueryRaw", GetType(System.String))
        End With

        ' Each pair is a data source name the report expects plus the default stored procedure
        ' that fills it. Only the procedure names can be replaced below; the data source names
        ' stay fixed.
        Dim myStoredProcMasterData As String = "MasterData"
        Dim myStoredProcMasterDataFullBind As String = "pfims71360AcCusCreditNoteM"

        Dim myStoredProcDetailData As String = "DetailData"
        Dim myStoredProcDetailDataFullBind As String = "pfims71360AcCusCreditNoteD"

        Dim myStoredProcPaymentData As String = "PaymentData"
        Dim myStoredProcPaymentDataFullBind As String = "pfims71360AcCusCreditNoteAs"

        Dim myStoredProcArticleMasterData As String = "ArticleMasterData"
        Dim myStoredProcArticleMasterDataFullBind As String = "pfims71360AcCusCreditNoteDArticleMaster"

        Dim myStoredProcArticleSummaryData As String = "ArticleSummaryData"
        Dim myStoredProcArticleSummaryDataFullBind As String = "pfims71360AcCusCreditNoteDArticle"

        Dim myStoredProcGSTSummaryData As String = "GSTSummaryData"
        Dim myStoredProcGSTSummaryDataFullBind As String = "pfims71360AcCusCreditNoteMGSTSummary"

        ' When the company enables custom report queries, each default procedure name is passed to
        ' GetReportStoredProcName with the report object and data source name, and the returned
        ' name replaces the default. Otherwise the six defaults stay.
        Dim bolEnableEmailNotificationTaskCustomReportStoredProc As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(AcCompanyID, myDBConnection)

        If bolEnableEmailNotificationTaskCustomReportStoredProc = True Then
            myStoredProcMasterDataFullBind = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myStoredProcMasterData, myStoredProcMasterDataFullBind, myDBConnection)

            myStoredProcDetailDataFullBind = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myStoredProcDetailData, myStoredProcDetailDataFullBind, myDBConnection)

            myStoredProcPaymentDataFullBind = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myStoredProcPaymentData, myStoredProcPaymentDataFullBind, myDBConnection)

            myStoredProcArticleMasterDataFullBind = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myStoredProcArticleMasterData, myStoredProcArticleMasterDataFullBind, myDBConnection)

            myStoredProcArticleSummaryDataFullBind = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myStoredProcArticleSummaryData, myStoredProcArticleSummaryDataFullBind, myDBConnection)

            myStoredProcGSTSummaryDataFullBind = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, myStoredProcGSTSummaryData, myStoredProcGSTSummaryDataFullBind, myDBConnection)

        End If

        ' Using the same document number as both bounds turns BETWEEN into an exact match:
        ' AcCusCreditNoteMID must equal the schedule's DocumentNumber. The generated script text
        ' becomes the FilterCriteria value of every procedure call below.
        Dim myReportDocumentFilterCriteria As New SymeTra("AcCusCreditNoteMID BETWEEN @DocumentNo#s AND @DocumentNo#s")
        myReportDocumentFilterCriteria.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)
        Dim myReportDocumentFilterCriteriaScript As String = myReportDocumentFilterCriteria.GenerateScript(False)

        ' Fixed to False here, so every command below takes the Else branch and receives an empty
        ' location filter with AccessibleLocationIsFiltered set to "N".
        Dim myIsFilteredByAccessLocation As Boolean = False

        ' All six standard commands share one placeholder list in the same order and differ only
        ' in procedure name. IsFiltered is sent as "Y" with the document filter, and the customer
        ' filter is sent empty with CustomerIsFiltered "N".
        Dim myReportMasterCommand As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", myStoredProcMasterDataFullBind))
        myReportMasterCommand.SetParameter("FilterCriteria", myReportDocumentFilterCriteriaScript, True)
        myReportMasterCommand.SetParameter("IsFiltered", "Y", True)
        myReportMasterCommand.SetParameter("CustomerFilter", String.Empty, True)
        myReportMasterCommand.SetParameter("CustomerIsFiltered", "N", True)
        ' The date parameters take the detail's report dates, which DoSyncData sets to the
        ' document date.
        myReportMasterCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myReportMasterCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        If myIsFilteredByAccessLocation = True Then
            myReportMasterCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportMasterCommand.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myReportMasterCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportMasterCommand.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myReportMasterCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim myReportDetailCommand As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", myStoredProcDetailDataFullBind))
        myReportDetailCommand.SetParameter("FilterCriteria", myReportDocumentFilterCriteriaScript, True)
        myReportDetailCommand.SetParameter("IsFiltered", "Y", True)
        myReportDetailCommand.SetParameter("CustomerFilter", String.Empty, True)
        myReportDetailCommand.SetParameter("CustomerIsFiltered", "N", True)
        myReportDetailCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myReportDetailCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        If myIsFilteredByAccessLocation = True Then
            myReportDetailCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportDetailCommand.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myReportDetailCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportDetailCommand.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myReportDetailCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim myReportPaymentDataCommand As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", myStoredProcPaymentDataFullBind))
        myReportPaymentDataCommand.SetParameter("FilterCriteria", myReportDocumentFilterCriteriaScript, True)
        myReportPaymentDataCommand.SetParameter("IsFiltered", "Y", True)
        myReportPaymentDataCommand.SetParameter("CustomerFilter", String.Empty, True)
        myReportPaymentDataCommand.SetParameter("CustomerIsFiltered", "N", True)
        myReportPaymentDataCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myReportPaymentDataCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        If myIsFilteredByAccessLocation = True Then
            myReportPaymentDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportPaymentDataCommand.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myReportPaymentDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportPaymentDataCommand.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myReportPaymentDataCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Here the date parameters are set after the location parameters. SetParameter is called
        ' by name, and the placeholder order in the command text is the same as for the other
        ' commands.
        Dim myReportArticleMasterDataCommand As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", myStoredProcArticleMasterDataFullBind))
        myReportArticleMasterDataCommand.SetParameter("FilterCriteria", myReportDocumentFilterCriteriaScript, True)
        myReportArticleMasterDataCommand.SetParameter("IsFiltered", "Y", True)
        myReportArticleMasterDataCommand.SetParameter("CustomerFilter", String.Empty, True)
        myReportArticleMasterDataCommand.SetParameter("CustomerIsFiltered", "N", True)
        If myIsFilteredByAccessLocation = True Then
            myReportArticleMasterDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportArticleMasterDataCommand.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myReportArticleMasterDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportArticleMasterDataCommand.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myReportArticleMasterDataCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myReportArticleMasterDataCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        myReportArticleMasterDataCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim myReportArticleSummaryDataCommand As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", myStoredProcArticleSummaryDataFullBind))
        myReportArticleSummaryDataCommand.SetParameter("FilterCriteria", myReportDocumentFilterCriteriaScript, True)
        myReportArticleSummaryDataCommand.SetParameter("IsFiltered", "Y", True)
        myReportArticleSummaryDataCommand.SetParameter("CustomerFilter", String.Empty, True)
        myReportArticleSummaryDataCommand.SetParameter("CustomerIsFiltered", "N", True)
        If myIsFilteredByAccessLocation = True Then
            myReportArticleSummaryDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportArticleSummaryDataCommand.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myReportArticleSummaryDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportArticleSummaryDataCommand.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myReportArticleSummaryDataCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myReportArticleSummaryDataCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        myReportArticleSummaryDataCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim myReportGSTSummaryDataCommand As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", myStoredProcGSTSummaryDataFullBind))
        myReportGSTSummaryDataCommand.SetParameter("FilterCriteria", myReportDocumentFilterCriteriaScript, True)
        myReportGSTSummaryDataCommand.SetParameter("IsFiltered", "Y", True)
        myReportGSTSummaryDataCommand.SetParameter("CustomerFilter", String.Empty, True)
        myReportGSTSummaryDataCommand.SetParameter("CustomerIsFiltered", "N", True)
        myReportGSTSummaryDataCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myReportGSTSummaryDataCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
        If myIsFilteredByAccessLocation = True Then
            myReportGSTSummaryDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportGSTSummaryDataCommand.SetParameter("AccessibleLocationIsFiltered", "Y", True)
        Else
            myReportGSTSummaryDataCommand.SetParameter("AccessibleLocationFilter", String.Empty, True)
            myReportGSTSummaryDataCommand.SetParameter("AccessibleLocationIsFiltered", "N", True)
        End If
        myReportGSTSummaryDataCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        ' Registers the six standard sources with item numbers 1 to 6. Each command is passed
        ' three ways: the script without date binding, the fully generated script and the raw SQL
        ' template. The as-at date argument is Report_DateTo. The .Value reads need both report
        ' dates set, which DoSyncData provides.
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtReportDataSource, 1, myStoredProcMasterData, myReportMasterCommand.GenerateScriptWithoutDateBinding(), myReportMasterCommand.GenerateScript(False), myReportMasterCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtReportDataSource, 2, myStoredProcDetailData, myReportDetailCommand.GenerateScriptWithoutDateBinding(), myReportDetailCommand.GenerateScript(False), myReportDetailCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtReportDataSource, 3, myStoredProcPaymentData, myReportPaymentDataCommand.GenerateScriptWithoutDateBinding(), myReportPaymentDataCommand.GenerateScript(False), myReportPaymentDataCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtReportDataSource, 4, myStoredProcArticleMasterData, myReportArticleMasterDataCommand.GenerateScriptWithoutDateBinding(), myReportArticleMasterDataCommand.GenerateScript(False), myReportArticleMasterDataCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtReportDataSource, 5, myStoredProcArticleSummaryData, myReportArticleSummaryDataCommand.GenerateScriptWithoutDateBinding(), myReportArticleSummaryDataCommand.GenerateScript(False), myReportArticleSummaryDataCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtReportDataSource, 6, myStoredProcGSTSummaryData, myReportGSTSummaryDataCommand.GenerateScriptWithoutDateBinding(), myReportGSTSummaryDataCommand.GenerateScript(False), myReportGSTSummaryDataCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)

        ' Custom data sources listed for this report object are added after the standard six. Each
        ' uses the ItemNo and DataSourceName from its row, the same parameter values, and the
        ' procedure named in CustomQueryName.
        If bolEnableEmailNotificationTaskCustomReportStoredProc = True Then
            Dim dtCustomReport As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)
            For Each drCR As DataRow In dtCustomReport.Rows
                ' ItemNo must be numeric in every custom row; a non-numeric value throws here.
                Dim myCRItemNo As Integer = Convert.ToInt32(drCR("ItemNo"))
                Dim myCRCustomQueryName As String = drCR("CustomQueryName").ToString
                Dim myCRDataSourceName As String = drCR("DataSourceName").ToString
                Dim myCRDSCommand As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @AccessibleLocationFilter#s, @AccessibleLocationIsFiltered#s, @DateFrom#d, @DateTo#d, @AcCompanyID#s ", myCRCustomQueryName))
                With myCRDSCommand
                    .SetParameter("FilterCriteria", myReportDocumentFilterCriteriaScript, True)
                    .SetParameter("IsFiltered", "Y", True)
                    .SetParameter("CustomerFilter", String.Empty, True)
                    .SetParameter("CustomerIsFiltered", "N", True)
                    .SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
                    .SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)
                    If myIsFilteredByAccessLocation = True Then
                        .SetParameter("AccessibleLocationFilter", String.Empty, True)
                        .SetParameter("AccessibleLocationIsFiltered", "Y", True)
                    Else
                        .SetParameter("AccessibleLocationFilter", String.Empty, True)
                        .SetParameter("AccessibleLocationIsFiltered", "N", True)
                    End If
                    .SetParameter("AcCompanyID", AcCompanyID, True)
                End With
                SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(dtReportDataSource, myCRItemNo, myCRDataSourceName, myCRDSCommand.GenerateScriptWithoutDateBinding(), myCRDSCommand.GenerateScript(False), myCRDSCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)

            Next
        End If

        ' Both tables join the dataset only after all registrations, so the serialized copy also
        ' includes any custom data sources.
        dsReport.Tables.Add(dtReportParams)
        dsReport.Tables.Add(dtReportDataSource)

        ' The dataset is XML-serialized, turned into UTF-8 bytes and compressed into the
        ' DataSourceObject of the ReportParams entry. ASCIIEncoding.UTF8 is the shared
        ' Encoding.UTF8 inherited from Encoding, so the bytes are UTF-8.
        Dim mySRC As New SerializeReportDataset
        mySRC.DsReport = dsReport

        Dim myItemAcEInvoiceEmailScheduleDReportQuery As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
        ' Display sequence counter. The ReportParams entry takes 1 and each data source row takes
        ' the next number, so six standard sources and no custom ones give sequences 1 through 7.
        Dim myItemAcEInvoiceEmailScheduleDReportQueryItemNo As Integer = 1

        With myItemAcEInvoiceEmailScheduleDReportQuery
            .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
            .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
            ' Every entry carries the detail's ItemNo, matching the schedule ID, ItemNo and
            ' company that the send phase passes when it loads report data sources.
            .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
            .ItemDisplaySeq = myItemAcEInvoiceEmailScheduleDReportQueryItemNo
            .DataSourceName = FTableReportParams
            ' All three query fields of the ReportParams entry hold the same literal SELECT, since
            ' it has no parameters left to bind.
            .DataSourceQuery = mySBReportQuery.ToString
            .DataSourceQueryPartialBinded = mySBReportQuery.ToString
            .DataSourceQueryRaw = mySBReportQuery.ToString
            .DataSourceObject = SmartLib.Compress(System.Text.ASCIIEncoding.UTF8.GetBytes(GenericXmlSerializer.SerializeObject(Of SerializeReportDataset)(mySRC)))

            .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID

            .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
            .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
            .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
            .Stamp = 0
        End With
        paramAcEInvoiceEmailScheduleDReportQueryList.Add(myItemAcEInvoiceEmailScheduleDReportQuery)

        Dim mylst As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
        ' For each registered row, the full-bind text goes to DataSourceQuery, the row's
        ' DataSourceQuery text goes to DataSourceQueryPartialBinded, and the raw text goes to
        ' DataSourceQueryRaw.
        For Each drRDS As DataRow In dtReportDataSource.Rows
            Dim myRDSItemNo As Integer = Convert.ToInt32(drRDS("ItemNo"))
            Dim myRDSDataSourceName As String = drRDS("DataSourceName").ToString
            Dim myRDSDataSourceQuery As String = drRDS("DataSourceQuery").ToString
            Dim myRDSDataSourceQueryFullBind As String = drRDS("DataSourceQueryFullBind").ToString
            Dim myRDSDataSourceQueryRaw As String = drRDS("DataSourceQueryRaw").ToString

            ' The counter is incremented before use, so the first data source gets sequence 2,
            ' right after ReportParams.
            myItemAcEInvoiceEmailScheduleDReportQueryItemNo = myItemAcEInvoiceEmailScheduleDReportQueryItemNo + 1

            Dim myItemAcEInvoiceEmailScheduleDReportQuery_In As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
            With myItemAcEInvoiceEmailScheduleDReportQuery_In
                .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
                .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
                .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
                .ItemDisplaySeq = myItemAcEInvoiceEmailScheduleDReportQueryItemNo
                .DataSourceName = myRDSDataSourceName
                .DataSourceQuery = myRDSDataSourceQueryFullBind
                .DataSourceQueryPartialBinded = myRDSDataSourceQuery
                .DataSourceQueryRaw = myRDSDataSourceQueryRaw

                .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID

                .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
                .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
                .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
                .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
                .Stamp = 0
            End With
            mylst.Add(myItemAcEInvoiceEmailScheduleDReportQuery_In)
        Next

        ' Data source entries are appended after the ReportParams entry, so list order matches
        ' display sequence.
        paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(mylst)

    End Function
#End Region

#Region "Send Email"

    ''' <summary>
    ''' Sends every schedule returned by the pending procedure for this document type, task, project
    ''' and company. Each schedule runs nine logged steps: load its data sources; add company, user
    ''' and parameter data; run the data source queries; build the report; send it; then record
    ''' SUCCESS on its detail row. A failure in any step is logged and recorded as FAILED with a
    ''' higher retry count, and the loop moves on to the next schedule.
    ''' </summary>
    Private Function DoSendScheduledEInvoiceEmail() As Boolean

        DoSendScheduledEInvoiceEmail = False

        Dim dtPendingScheduledEInvoiceEmail As New DataTable

        'Get pending scheduled email.
        Dim mySQLConnection As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            ' One connection is opened for the whole send pass and reused by every query and
            ' update below. The Finally block closes it.
            mySQLConnection.Open()

            ' Parameters are the current time, this runner's document type, the task enum name,
            ' and the base class project and company IDs. A CommandTimeout of 600 gives each query
            ' up to ten minutes.
            Dim mySQL As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
            Using mySQLDA As New SqlDataAdapter(mySQL, mySQLConnection)
                mySQLDA.SelectCommand.CommandType = CommandType.Text
                mySQLDA.SelectCommand.CommandTimeout = 600
                mySQLDA.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now())
                mySQLDA.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
                mySQLDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString)
                mySQLDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", AcEInvoiceProjectMID)
                mySQLDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                mySQLDA.Fill(dtPendingScheduledEInvoiceEmail)
            End Using

            ' myEmailSuccessRowCount rises for every row before that row is attempted. In the
            ' progress text it is therefore the position of the current row, whatever the outcome.
            Dim myEmailSuccessRowCount As Integer = 0
            Dim myEmailFailedRowCount As Integer = 0
            Dim myTotalRowCount As Integer = dtPendingScheduledEInvoiceEmail.Rows.Count

            ' The progress bar spans all pending rows and advances once per row.
            pbarMaster.Position = 0
            pbarMaster.Properties.Maximum = myTotalRowCount
            For Each dr As DataRow In dtPendingScheduledEInvoiceEmail.Rows
                Dim myAcCompanyID As String = dr("AcCompanyID").ToString
                Dim myAcEInvoiceEmailScheduleMID As String = dr("AcEInvoiceEmailScheduleMID").ToString
                Dim myScheduleDateTime As DateTime = Convert.ToDateTime(dr("ScheduleDateTime"))
                Dim myReportTitle As String = dr("ReportTitle").ToString
                Dim myDocumentNumber As String = dr("DocumentNumber").ToString
                Dim myDocumentType As String = dr("DocumentType").ToString
                ' Only the exact text "Y" turns on sending when MasterData is empty. Any other
                ' value, including NULL (whose ToString is empty), leaves it off.
                Dim bolEnableEmailSendWithEmptyData As Boolean = IIf(dr("EnableEmailSendWithEmptyData").ToString = "Y", True, False)

                ' Reset for each schedule. It is set only when the MasterData query returns at
                ' least one row.
                Dim bolIsDataExists As Boolean = False

                ' Captured before the work starts. It is later stored as the process date, process
                ' date-time and send start time; the send end time is read separately when the row
                ' is updated.
                Dim myEmailProcessDate As DateTime = Now

                myEmailSuccessRowCount = myEmailSuccessRowCount + 1

                lblProgress.Text = String.Format("Sending scheduled email: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", myAcEInvoiceEmailScheduleMID, myScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), myReportTitle, myEmailSuccessRowCount.ToString, myTotalRowCount.ToString)
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1

                ' DoEvents lets the form repaint the label and progress bar between rows of this
                ' long loop.
                Windows.Forms.Application.DoEvents()

                ' The manager is built from the pending row and holds the email header and report
                ' state that every step below uses. It is created outside the inner Try, so the
                ' Catch can still read its header.
                Dim myEmailHeader As New SmartEInvoiceEmailScheduleManager(dr)

                Try
                    DoAddLog(String.Format("  Document Number: {0} Document Type: {1}", myDocumentNumber, myDocumentType))

                    DoAddLog("  Preparing email data sources...[1/9]")
                    ' Loads the report query records saved for this schedule ID and ItemNo, and
                    ' hands them to the manager as its data source list.
                    Dim mySQLReportDS As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
                    Dim dtReportDS As New DataTable
                    Using myCMDReportDSDA As New SqlDataAdapter(mySQLReportDS, mySQLConnection)
                        myCMDReportDSDA.SelectCommand.CommandType = CommandType.Text
                        myCMDReportDSDA.SelectCommand.CommandTimeout = 600
                        myCMDReportDSDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailHeader.EmailHeader.AcEInvoiceEmailScheduleMID)
                        myCMDReportDSDA.SelectCommand.Parameters.AddWithValue("ItemNo", myEmailHeader.EmailHeader.ItemNo)
                        myCMDReportDSDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailHeader.EmailHeader.AcCompanyID)
                        myCMDReportDSDA.Fill(dtReportDS)
                    End Using
                    myEmailHeader.DoAddEmailReportDataSources(dtReportDS)

                    'Add additional report data

                    DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")
                    ' Company profile rows come from Acvw_StdRptCompanyProfile for the schedule's
                    ' company. The user query returns only the ID and name of the schedule's user.
                    Dim mySQLReportDataCP As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
                    Dim dtReportDataCP As New DataTable
                    Using myCMDReportDADataCP As New SqlDataAdapter(mySQLReportDataCP, mySQLConnection)
                        myCMDReportDADataCP.SelectCommand.CommandType = CommandType.Text
                        myCMDReportDADataCP.SelectCommand.CommandTimeout = 600
                        myCMDReportDADataCP.SelectCommand.Parameters.AddWithValue("AcCompanyID", myEmailHeader.EmailHeader.AcCompanyID)
                        myCMDReportDADataCP.Fill(dtReportDataCP)
                    End Using

                    DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
                    Dim mySQLReportDataUP As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
                    Dim dtReportDataUP As New DataTable
                    Using myCMDReportDADataUP As New SqlDataAdapter(mySQLReportDataUP, mySQLConnection)
                        myCMDReportDADataUP.SelectCommand.CommandType = CommandType.Text
                        myCMDReportDADataUP.SelectCommand.CommandTimeout = 600
                        myCMDReportDADataUP.SelectCommand.Parameters.AddWithValue("AcUserID", myEmailHeader.EmailHeader.AcUserID)
                        myCMDReportDADataUP.Fill(dtReportDataUP)
                    End Using

                    ' Both profile tables are added under fixed names, before the report
                    ' parameters and data sources.
                    myEmailHeader.DoAddReportData_CompanyProfile(dtReportDataCP, "Company Profile")
                    myEmailHeader.DoAddReportData_UserProfile(dtReportDataUP, "User Profile")

                    DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
                    myEmailHeader.DoAddReportData_ReportParams()

                    'End Add additional report data

                    DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")

                    ' The ReportParams entry is skipped here, because report parameters are
                    ' handled by the DoAddReportData_ReportParams call in step 4. Every other
                    ' entry's stored query text is run on the shared connection, and its rows are
                    ' added under its data source name.
                    For Each myItem In myEmailHeader.EmailReportDataSource
                        If Not myItem.DataSourceName.Equals("ReportParams") Then
                            Dim myMasterDS As New DataTable

                            Dim mySQLCommandDetails As String = myItem.DataSourceQuery
                            Using myCommand As New SqlDataAdapter(mySQLCommandDetails, mySQLConnection)
                                myCommand.SelectCommand.CommandType = CommandType.Text
                                myCommand.SelectCommand.CommandTimeout = 600
                                myCommand.Fill(myMasterDS)
                            End Using

                            ' Only MasterData decides whether the report has data; empty detail or
                            ' summary sources do not count.
                            If myItem.DataSourceName.Equals("MasterData") Then
                                If myMasterDS.Rows.Count > 0 Then
                                    bolIsDataExists = True
                                End If
                            End If

                            myEmailHeader.DoAddReportData(myMasterDS, myItem.DataSourceName)
                        End If
                    Next

                    DoAddLog("  Preparing report...[6/9]")
                    ' The report is built only after every data source has been added, so all of
                    ' its tables are in place.
                    myEmailHeader.DoReport_Build()

                    DoAddLog("  Sending email...[7/9]")
                    ' Both flags go to the send call. With empty-data sending off and no
                    ' MasterData rows, the log recorded below reads "No email sent due to empty
                    ' data." while the status is still SUCCESS.
                    myEmailHeader.DoReport_SendEmail(bolEnableEmailSendWithEmptyData, bolIsDataExists)

                    DoAddLog("  Saving record state...[8/9]")
                    ' Reloads the detail row by schedule ID and ItemNo so the command builder can
                    ' derive an UPDATE for it. If no row matches, nothing is written.
                    Dim mySQLEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Dim dtEmailScheduleD As New DataTable
                    Using myCMDAcEInvoiceEmailScheduleDDA As New SqlDataAdapter(mySQLEmailScheduleD, mySQLConnection)
                        myCMDAcEInvoiceEmailScheduleDDA.SelectCommand.CommandType = CommandType.Text
                        myCMDAcEInvoiceEmailScheduleDDA.SelectCommand.CommandTimeout = 600
                        myCMDAcEInvoiceEmailScheduleDDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailHeader.EmailHeader.AcEInvoiceEmailScheduleMID)
                        myCMDAcEInvoiceEmailScheduleDDA.SelectCommand.Parameters.AddWithValue("ItemNo", myEmailHeader.EmailHeader.ItemNo)
                        Dim myCMDAcEInvoiceEmailScheduleDDACB As New SqlCommandBuilder(myCMDAcEInvoiceEmailScheduleDDA)
                        myCMDAcEInvoiceEmailScheduleDDA.Fill(dtEmailScheduleD)

                        If dtEmailScheduleD.Rows.Count > 0 Then
                            Dim myDR As DataRow = dtEmailScheduleD.Rows(0)
                            If myEmailHeader.EmailHeader.FileNameAttachment IsNot Nothing Then
                                ' Attachment names longer than 100 characters are cut to their
                                ' first 100; a 130-character name, for example, keeps characters 1
                                ' to 100. A Nothing name leaves the stored value unchanged.
                                If myEmailHeader.EmailHeader.FileNameAttachment.Length > 100 Then
                                    myDR("FileNameAttachment") = myEmailHeader.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    myDR("FileNameAttachment") = myEmailHeader.EmailHeader.FileNameAttachment
                                End If
                            End If
                            ' Subject and bodies are saved as the manager holds them after
                            ' sending, which may differ from the values stored at generation time.
                            myDR("EmailSubject") = myEmailHeader.EmailHeader.EmailSubject
                            myDR("EmailMessageBodyMode") = myEmailHeader.EmailHeader.EmailMessageBodyMode
                            myDR("EmailMessageBodyPlainText") = myEmailHeader.EmailHeader.EmailMessageBodyPlainText
                            myDR("EmailMessageBodyHTML") = myEmailHeader.EmailHeader.EmailMessageBodyHTML
                            myDR("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
                            myDR("EmailProcessBy") = FProcessBy
                            ' AUTO when the run was triggered automatically, MANUAL for any other
                            ' trigger method.
                            If SyncTriggerMethod = SyncTriggerMethodEnum.Automatic Then
                                myDR("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                            Else
                                myDR("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                            End If
                            myDR("EmailProcessDate") = myEmailProcessDate.Date
                            myDR("EmailProcessDateTime") = myEmailProcessDate
                            myDR("EmailSendStartDate") = myEmailProcessDate
                            ' Send end time is read when the row is written, so end minus start
                            ' covers all nine steps for this schedule.
                            myDR("EmailSendEndDate") = Now
                            ' The log says the email was sent when empty-data sending is enabled
                            ' or MasterData had rows, and gives the empty-data message otherwise.
                            If bolEnableEmailSendWithEmptyData = True Then
                                myDR("EmailProcessLog") = "Email sent successfully."
                            Else
                                If bolIsDataExists = True Then
                                    myDR("EmailProcessLog") = "Email sent successfully."
                                Else
                                    myDR("EmailProcessLog") = "No email sent due to empty data."
                                End If
                            End If
                            ' A success resets the retry count to 0 and stores the batch ID from
                            ' the manager's header.
                            myDR("EmailRetrySendCount") = 0
                            myDR("AcEmailBatchID") = myEmailHeader.EmailHeader.FileBatchID
                            myCMDAcEInvoiceEmailScheduleDDA.Update(dtEmailScheduleD)
                        End If

                    End Using
                    DoAddLog("  Process completed.[9/9]")
                Catch ex As Exception
                    ' The failure path repeats the same reload and update. It writes FAILED, the
                    ' exception text prefixed with "Process failed." and the stored retry count
                    ' plus one, so 2 becomes 3. Header fields the manager had filled before the
                    ' failure are saved as they stand.
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(ex.Message)
                    Dim mySQLEmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
                    Dim dtEmailScheduleD As New DataTable
                    Using myCMDAcEInvoiceEmailScheduleDDA As New SqlDataAdapter(mySQLEmailScheduleD, mySQLConnection)
                        myCMDAcEInvoiceEmailScheduleDDA.SelectCommand.CommandType = CommandType.Text
                        myCMDAcEInvoiceEmailScheduleDDA.SelectCommand.CommandTimeout = 600
                        myCMDAcEInvoiceEmailScheduleDDA.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", myEmailHeader.EmailHeader.AcEInvoiceEmailScheduleMID)
                        myCMDAcEInvoiceEmailScheduleDDA.SelectCommand.Parameters.AddWithValue("ItemNo", myEmailHeader.EmailHeader.ItemNo)
                        Dim myCMDAcEInvoiceEmailScheduleDDACB As New SqlCommandBuilder(myCMDAcEInvoiceEmailScheduleDDA)
                        myCMDAcEInvoiceEmailScheduleDDA.Fill(dtEmailScheduleD)

                        If dtEmailScheduleD.Rows.Count > 0 Then
                            Dim myDR As DataRow = dtEmailScheduleD.Rows(0)
                            If myEmailHeader.EmailHeader.FileNameAttachment IsNot Nothing Then
                                If myEmailHeader.EmailHeader.FileNameAttachment.Length > 100 Then
                                    myDR("FileNameAttachment") = myEmailHeader.EmailHeader.FileNameAttachment.Substring(0, 100)
                                Else
                                    myDR("FileNameAttachment") = myEmailHeader.EmailHeader.FileNameAttachment
                                End If
                            End If
                            myDR("EmailSubject") = myEmailHeader.EmailHeader.EmailSubject
                            myDR("EmailMessageBodyMode") = myEmailHeader.EmailHeader.EmailMessageBodyMode
                            myDR("EmailMessageBodyPlainText") = myEmailHeader.EmailHeader.EmailMessageBodyPlainText
                            myDR("EmailMessageBodyHTML") = myEmailHeader.EmailHeader.EmailMessageBodyHTML
                            myDR("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
                            myDR("EmailProcessBy") = FProcessBy
                            If SyncTriggerMethod = SyncTriggerMethodEnum.Automatic Then
                                myDR("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
                            Else
                                myDR("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
                            End If
                            myDR("EmailProcessDate") = myEmailProcessDate.Date
                            myDR("EmailProcessDateTime") = myEmailProcessDate
                            myDR("EmailSendStartDate") = myEmailProcessDate
                            myDR("EmailSendEndDate") = Now
                            myDR("EmailProcessLog") = String.Format("Process failed. {0}", ex.Message)
                            ' Convert.ToInt32 needs a numeric stored count; rows saved by
                            ' DoSaveToDatabase start at 0. An exception thrown inside this Catch
                            ' is not handled here, so it reaches the outer handler and ends the
                            ' loop.
                            myDR("EmailRetrySendCount") = Convert.ToInt32(myDR("EmailRetrySendCount")) + 1
                            myDR("AcEmailBatchID") = myEmailHeader.EmailHeader.FileBatchID
                            myCMDAcEInvoiceEmailScheduleDDA.Update(dtEmailScheduleD)
                        End If

                    End Using
                End Try
            Next

        Catch ex As Exception
            ' Errors outside any single schedule, such as opening the connection or running the
            ' pending query, mark the whole sync Failed and end the pass. Finally still closes the
            ' connection and resets the label.
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SmartEInvoiceTaskBase.SyncStatusEnum.Failed
            Exit Function
        Finally
            mySQLConnection.Close()
            lblProgress.Text = "-"
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Runs the base class's data sync before this task's own generation work.
    ''' </summary>
    Private Sub DoSyncDocumentRecords()
        MyBase.DoSyncData()
    End Sub

    ''' <summary>
    ''' Works in two phases. First it generates schedule records for every document of every
    ''' selected task. Then it closes the shared connection and calls DoSendScheduledEInvoiceEmail.
    ''' The send phase runs whether or not generation succeeded.
    ''' </summary>
    Protected Overrides Async Sub DoSyncData()
        DoSyncDocumentRecords()

        ' A failed open is only logged here, and execution continues into the task query.
        FmyConnection = New SqlConnection(myDBConnection.DBConnectionString)
        Try
            FmyConnection.Open()
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
        End Try

        ' Task log values. Only the failure path writes them: sequence 1, status False, the error
        ' text, and the time from start to the error.
        Dim myTaskLogDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myLogSeq As Integer = 1
        Dim myLogStatus As Boolean = False
        Dim myLogRemark As String = String.Empty

        Dim myLogStart As DateTime = Now
        Dim myLogEnd As DateTime = Now

        Dim myStoreHistID As String = String.Empty
        Dim myLogError As String = String.Empty

        Dim myTotalRowCount As Integer = 0
        Dim myItemRowCount As Integer = 0

        ' Maximum 0 keeps the bar empty until the first task sets it to its document count.
        pbarMaster.Properties.Maximum = 0
        pbarMaster.Position = 0

        Dim myEInvoiceAPI As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        'Create Document
        Try

            ' Selects the email tasks for this task ID, document type and company. LastSyncDate
            ' comes from GetLastSyncDateByType in the base class.
            Dim mySQLSelect As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")

            mySQLSelect.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
            mySQLSelect.SetParameter("DocumentType", FDocumentType, True)
            mySQLSelect.SetParameter("AcCompanyID", AcCompanyID, True)
            mySQLSelect.SetParameter("LastSyncDate", GetLastSyncDateByType())

            ' Runs on the class-level connection opened above, as does the per-task document
            ' query.
            Dim dtMaster As DataTable = mySQLSelect.ExecuteDataTable(FmyConnection)

            myTotalRowCount = dtMaster.Rows.Count
            For Each drMaster As DataRow In dtMaster.Rows
                myItemRowCount = myItemRowCount + 1
                Dim myAcEInvoiceEmailMID As String = drMaster("AcEInvoiceEmailMID").ToString
                Dim myAcEInvoiceTaskMID As String = drMaster("AcEInvoiceTaskMID").ToString
                ' The project comes from the runner, not from the task row.
                Dim myAcEInvoiceProjectMID As String = AcEInvoiceProjectMID
                Dim myAcCompanyEmailSettingID As String = drMaster("AcCompanyEmailSettingID").ToString
                Dim myAcCompanyEmailMessageID As String = drMaster("AcCompanyEmailMessageID").ToString
                ' The TO address is filled per document from the buyer's registered e-invoice
                ' email. CC and BCC come from the task row and are shared by all of its documents.
                Dim myEmail_TO As String = String.Empty
                Dim myEmail_CC As String = drMaster("Email_CC").ToString
                Dim myEmail_BCC As String = drMaster("Email_BCC").ToString
                Dim myAcObjectID As String = drMaster("AcObjectID").ToString
                Dim myAcReportFormatID As String = drMaster("AcReportFormatID").ToString
                Dim myReportTitle As String = drMaster("ReportTitle").ToString
                ' Both schedule dates are Today, a date with no time part, so the detail's
                ' ScheduleDate and ScheduleDateTime both fall at midnight of the run day.
                Dim myScheduleDateFrom As Date = Today
                Dim myScheduleDateTo As Date = Today
                Dim myAcUserID As String = drMaster("AcUserID").ToString
                Dim myProcessBy As String = FProcessBy
                Dim myProcessDateTime As DateTime = Now
                Dim myEmailSubject As String = drMaster("EmailSubject").ToString
                Dim myEmailMessageBodyMode As String = drMaster("EmailMessageBodyMode").ToString
                Dim myEmailMessageBodyPlainText As String = drMaster("EmailMessageBodyPlainText").ToString
                Dim myEmailMessageBodyHTML As String = drMaster("EmailMessageBodyHTML").ToString

                lblProgress.Text = String.Format("Process activate tasks:  {0}...[{1}/{2}]", myAcEInvoiceTaskMID, myItemRowCount.ToString, myTotalRowCount.ToString)
                DoAddLog(lblProgress.Text)

                ' For each task, the documents to email are read with the same filters plus the
                ' task's email ID.
                Dim mySQLDetails As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t")

                mySQLDetails.SetParameter("AcEInvoiceTaskMID", AcEInvoiceTaskMID.ToString, True)
                mySQLDetails.SetParameter("DocumentType", FDocumentType, True)
                mySQLDetails.SetParameter("AcEInvoiceEmailMID", myAcEInvoiceEmailMID, True)
                mySQLDetails.SetParameter("AcCompanyID", AcCompanyID, True)
                mySQLDetails.SetParameter("LastSyncDate", GetLastSyncDateByType())

                Dim dt As DataTable = mySQLDetails.ExecuteDataTable(FmyConnection)

                Dim myDetailItemRowCount As Integer = 0
                Dim myDetailTotalRowCount As Integer = dt.Rows.Count
                ' The progress bar is reset for each task to that task's document count.
                pbarMaster.Properties.Maximum = myDetailTotalRowCount
                pbarMaster.Position = 0

                Windows.Forms.Application.DoEvents()

                For Each drDetail As DataRow In dt.Rows
                    myDetailItemRowCount = myDetailItemRowCount + 1

                    Dim myDocumentSource As String = drDetail("DocumentSource").ToString
                    Dim myDocumentType As String = drDetail("DocumentType").ToString
                    Dim myDocumentNumber As String = drDetail("DocumentNumber").ToString
                    Dim myAcLocationID As String = drDetail("AcLocationID").ToString
                    ' Convert.ToDateTime throws on a NULL document date. That ends generation for
                    ' all remaining documents and tasks through the outer Catch.
                    Dim myDocumentDate As DateTime = Convert.ToDateTime(drDetail("DocumentDate"))
                    Dim myDocumentCardID As String = drDetail("DocumentCardID").ToString
                    Dim myReferenceNumber As String = drDetail("ReferenceNumber").ToString

                    myEmail_TO = drDetail("EInvoiceRegEmail_Buyer").ToString

                    lblProgress.Text = String.Format("  Generate scheduled email for Document: {0}...[{1}/{2}]", myDocumentNumber, myDetailItemRowCount.ToString, myDetailTotalRowCount.ToString)
                    DoAddLog(lblProgress.Text)

                    pbarMaster.Position += 1
                    Windows.Forms.Application.DoEvents()

                    ' One schedule header per document, with a new GUID as its ID. The detail and
                    ' report query rows built next carry that ID as their link.
                    Dim myAcEInvoiceEmailScheduleM As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM

                    With myAcEInvoiceEmailScheduleM
                        .AcEInvoiceEmailScheduleMID = Guid.NewGuid.ToString
                        .AcEInvoiceEmailMID = myAcEInvoiceEmailMID

                        .AcEInvoiceTaskMID = myAcEInvoiceTaskMID
                        .AcEInvoiceProjectMID = myAcEInvoiceProjectMID

                        .AcLocationID = myAcLocationID

                        .DocumentSource = myDocumentSource
                        .DocumentType = myDocumentType
                        .DocumentDate = myDocumentDate
                        .DocumentCardID = myDocumentCardID
                        .DocumentNumber = myDocumentNumber

                        .ReferenceNumber = myReferenceNumber

                        ' New headers are always saved active, stamped 0, and created and edited
                        ' by the process name at the same moment.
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
                        .CreateDate = myProcessDateTime
                        .EditBy = myProcessBy
                        .EditDate = myProcessDateTime
                        .Stamp = 0
                    End With

                    Dim myAcEInvoiceEmailScheduleD As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD)
                    Dim myItemAcEInvoiceEmailScheduleD As New SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD

                    ' The output folder is the startup path plus Email\Schedule\EInvoice\ plus the
                    ' report object ID, created if missing. The attachment file name is the report
                    ' title after SmartLib.DoFileNameAutoCorrection, with .pdf appended.
                    Const myReportDirectory As String = "{0}\Email\Schedule\EInvoice\{1}"

                    Dim myReportPath As String = String.Format(myReportDirectory, Application.StartupPath, FReportObjectID)
                    Dim myFileExtension As String = ".pdf"

                    Dim myFileNameAutoCorrect As String = String.Empty
                    myFileNameAutoCorrect = SmartLib.DoFileNameAutoCorrection(myReportTitle)

                    Dim myFileNameAtt As String = String.Format("{0}\{1}{2}", myReportPath, myFileNameAutoCorrect, myFileExtension)

                    'If Directory Not exist, then create new folder.
                    If Not IO.Directory.Exists(myReportPath) Then
                        IO.Directory.CreateDirectory(myReportPath)
                    End If

                    ' A single detail with ItemNo 1. Its report date range and as-at date are all
                    ' the document date, so the date parameters of every report procedure equal
                    ' that date.
                    With myItemAcEInvoiceEmailScheduleD
                        .AcEInvoiceEmailScheduleDID = Guid.NewGuid.ToString
                        .AcEInvoiceEmailScheduleMID = myAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
                        .ItemNo = 1
                        .ItemDisplaySeq = 1

                        .AcCompanyID = myAcEInvoiceEmailScheduleM.AcCompanyID

                        .ScheduleDate = myAcEInvoiceEmailScheduleM.ScheduleDateFrom
                        ' ScheduleDateTime takes the header's ScheduleDateFrom, which is Today at
                        ' midnight, the same value as ScheduleDate.
                        .ScheduleDateTime = myAcEInvoiceEmailScheduleM.ScheduleDateFrom

                        .Report_AsAtDate = myDocumentDate
                        .Report_DateFrom = myDocumentDate
                        .Report_DateTo = myDocumentDate

                        .FileAttachment = Nothing
                        ' Only the file name is stored; the full folder path built above is not
                        ' part of the detail.
                        .FileNameAttachment = String.Format("{0}{1}", myFileNameAutoCorrect, myFileExtension)
                        .FileIsPasswordProtected = "N"
                        .FilePassword = String.Empty

                        .EmailSubject = myEmailSubject
                        .EmailMessageBodyMode = myEmailMessageBodyMode
                        .EmailMessageBodyPlainText = myEmailMessageBodyPlainText
                        .EmailMessageBodyHTML = myEmailMessageBodyHTML

                        ' The detail starts as SCHEDULED with empty process fields and zero
                        ' retries. The send phase overwrites these when it handles the row.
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

                        ' With "N", a credit note whose MasterData query returns no rows is
                        ' recorded in the send phase with the empty-data log message.
                        .EnableEmailSendWithEmptyData = "N"

                    End With

                    myAcEInvoiceEmailScheduleD.Add(myItemAcEInvoiceEmailScheduleD)

                    Dim myAcEInvoiceEmailScheduleDReportQuery As New List(Of SmartAcc.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
                    ' Fills the report query list for this detail before the save, because
                    ' DoSaveToDatabase inserts those rows together with the header and detail.
                    DoGenerate_AcEInvoiceEmailScheduleDReportQuery(myAcEInvoiceEmailScheduleDReportQuery, myItemAcEInvoiceEmailScheduleD, myAcEInvoiceEmailScheduleM)

                    Dim myError As String = String.Empty
                    ' A failed save throws, so the remaining documents and tasks are skipped and
                    ' the outer Catch marks the sync Failed.
                    If DoSaveToDatabase(myAcEInvoiceEmailScheduleM, myAcEInvoiceEmailScheduleD, myAcEInvoiceEmailScheduleDReportQuery, myError) = False Then
                        Throw New Exception("Failed to save to database. " & myError)
                    End If

                    ' Logged after each document's three record sets are inserted.
                    lblProgress.Text = String.Format("    Generated scheduled email for Document saved to database.")
                    DoAddLog(lblProgress.Text)

                Next
            Next

            ' Reached only when every document of every task was generated and saved.
            pbarMaster.Properties.Maximum = 0
            pbarMaster.Position = 0

            lblProgress.Text = String.Format("Process completed.")
            Windows.Forms.Application.DoEvents()

            ' Success is set here. A later failure outside a single schedule in the send phase can
            ' still change it to Failed.
            SyncStatus = SmartEInvoiceTaskBase.SyncStatusEnum.Success

        Catch ex As Exception
            ' The task log row records the failure with its start and end times and the elapsed
            ' milliseconds.
            myLogStatus = False
            myLogRemark = ex.Message
            lblProgress.Text = String.Format("Process completed with errors.")
            SyncErrorLog.AppendLine(ex.Message)
            SyncStatus = SmartEInvoiceTaskBase.SyncStatusEnum.Failed
            Windows.Forms.Application.DoEvents()

            myLogEnd = Now
            Dim myTimeDiffer As TimeSpan = myLogEnd - myLogStart
            ' Only this failure path calls AddToTaskLog, with empty strings and 0 in the fields
            ' this task does not fill.
            AddToTaskLog(myTaskLogDate, myLogSeq, myLogStatus, myLogRemark, String.Empty, String.Empty, String.Empty, String.Empty, 0, String.Empty, String.Empty, myLogStart, myLogEnd, Convert.ToInt64(myTimeDiffer.TotalMilliseconds))
        End Try

        ' Closing errors are ignored so that the send phase still runs.
        Try
            FmyConnection.Close()
        Catch ex As Exception

        End Try

        ' Sending runs after generation, including when generation failed, and opens its own
        ' connection instead of the one just closed.
        DoSendScheduledEInvoiceEmail()
    End Sub

End Class

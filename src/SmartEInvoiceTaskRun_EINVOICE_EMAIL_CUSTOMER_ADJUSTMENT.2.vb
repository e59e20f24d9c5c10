' Generates and sends scheduled Customer Adjustment e-invoice emails. DoSyncData reads the active
' email tasks and their documents. For each document it builds one schedule master, one schedule
' detail and a set of report query rows through DoGenerate_AcEInvoiceEmailScheduleDReportQuery,
' and DoSaveToDatabase inserts all three. Once that pass ends, DoSendScheduledEInvoiceEmail
' fetches the pending schedules due at the current time, runs their stored report queries, builds
' and emails each report, and writes SUCCESS or FAILED back onto the detail row. The methods share
' the inherited connection settings, company and project IDs, progress controls, SyncErrorLog and
' SyncStatus.
Imports ValbeRo.EldeNix.DynaMod.Models.ImportExport
Imports ValbeRo.EldeNix.DynaMod.Models.MSC
Imports ValbeRo.EldeNix.DynaMod.Models.PMO
Imports DevExpress.XtraEditors
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports Newtonsoft.Json
Imports System.Web.UI.WebControls
Imports System.Web.UI.Design
Imports MailBee
Imports CsvHelper

''' <summary>
''' Task for the EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT e-invoice job. One run creates schedule records
''' and then sends them, both within DoSyncData.
''' </summary>
Public Class SmartEInvoiceTaskRun_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT
  Inherits SmartEInvoiceTaskBase

  ''' <summary>
  ''' Replaced with a new connection at the start of every DoSyncData. This starting instance has no
  ''' connection string and is never opened.
  ''' </summary>
  Private FmyConnection As New SqlClient.SqlConnection
  ''' <summary>
  ''' Names the parameter table inside the serialized report dataset and is the DataSourceName of
  ''' the first report query row. The sender skips "ReportParams" by literal comparison, so this
  ''' value has to stay equal to that text.
  ''' </summary>
  Private FTableReportParams As String = "ReportParams"
  ''' <summary>
  ''' Names the table that RegisterReportDataSource fills. Its rows are later read back by column
  ''' name to make the per-data-source query rows.
  ''' </summary>
  Private FTableReportDataSource As String = "ReportDataSource"
  ''' <summary>
  ''' Report object key. It is passed to the stored-procedure and custom data source lookups and is
  ''' also the last folder of the attachment path.
  ''' </summary>
  Private FReportObjectID As String = "ims72000AcCusAdjustmentM"

  ''' <summary>
  ''' Written to EmailProcessBy when a send attempt is recorded, and to CreateBy/EditBy on generated
  ''' schedule rows.
  ''' </summary>
  Private FProcessBy As String = "PROCESS MANAGER"
  Private FDocumentType As String = "Customer Adjustment"

  ''' <summary>
  ''' Delegates straight to the base. The AUTO/MANUAL value recorded on sent rows comes from the
  ''' inherited SyncTriggerMethod.
  ''' </summary>
  Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
    MyBase.RunProcess(paramSyncTriggerMethod)
  End Sub

  Public Sub New()
    ' The enum's ToString text is sent as @AcEInvoiceTaskMID to the stored procedures, so the enum
    ' name has to match the task key the database uses.
    Me.AcEInvoiceTaskMID = SmartEInvoiceTaskEnum.EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT
  End Sub

  ''' <summary>
  ''' Inserts one schedule master, its detail rows and its report query rows, all through one
  ''' connection. Returns True only after all three adapters have updated. On any exception it
  ''' returns False with the message in paramError, and DoSyncData turns that into a thrown
  ''' exception.
  ''' </summary>
  Private Function DoSaveToDatabase(ByRef paramMyAcEInvoiceEmailScheduleM As ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM,
                                    ByRef paramMyAcEInvoiceEmailScheduleD As List(Of ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD),
                                    ByRef paramMyAcEInvoiceEmailScheduleDReportQuery As List(Of ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery),
                                    ByRef paramError As String) As Boolean
    Dim Result As Boolean = False

    Try
      ' 1 = 2 is never true, so each Fill loads only the column schema and no rows. Every row
      ' added later is therefore in Added state, and Update issues only INSERTs.
      Dim mySQL As String = "SELECT * FROM AcEInvoiceEmailScheduleM WHERE 1 = 2"
      Dim mySQL_D As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE 1 = 2"
      Dim mySQL_D_DataSource As String = "SELECT * FROM AcEInvoiceEmailScheduleDReportQuery WHERE 1 = 2"

      Using myConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Dim myDa As New SqlClient.SqlDataAdapter(mySQL, myConn)
        ' The command builder derives the INSERT for each adapter from its single-table SELECT.
        ' Each table needs its own adapter and builder for that reason.
        Dim myCb = New SqlClient.SqlCommandBuilder(myDa)

        Dim myDa_D As New SqlClient.SqlDataAdapter(mySQL_D, myConn)
        Dim myCb_D = New SqlClient.SqlCommandBuilder(myDa_D)

        Dim myDa_D_DataSource As New SqlClient.SqlDataAdapter(mySQL_D_DataSource, myConn)
        Dim myCb_D_DataSource = New SqlClient.SqlCommandBuilder(myDa_D_DataSource)

        ' DataTable for Master
        Dim myDt As New DataTable("AcEInvoiceEmailScheduleM")
        ' myConn is never opened explicitly. Fill and Update open and close it themselves around
        ' each call.
        myDa.Fill(myDt)

        Dim myDt_D As New DataTable("AcEInvoiceEmailScheduleD")
        myDa_D.Fill(myDt_D)

        Dim myDt_D_DataSource As New DataTable("AcEInvoiceEmailScheduleDReportQuery")
        myDa_D_DataSource.Fill(myDt_D_DataSource)

        Dim myDR As DataRow = Nothing
        ' Column names must exist in AcEInvoiceEmailScheduleM, or the indexer throws and the Catch
        ' turns it into a False result.
        myDR = myDt.NewRow
        myDR("AcEInvoiceEmailScheduleMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
        myDR("AcEInvoiceEmailMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceEmailMID
        myDR("AcEInvoiceTaskMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceTaskMID
        myDR("AcEInvoiceProjectMID") = paramMyAcEInvoiceEmailScheduleM.AcEInvoiceProjectMID
        myDR("AcLocationID") = paramMyAcEInvoiceEmailScheduleM.AcLocationID
        myDR("DocumentSource") = paramMyAcEInvoiceEmailScheduleM.DocumentSource
        myDR("DocumentType") = paramMyAcEInvoiceEmailScheduleM.DocumentType
        myDR("DocumentDate") = paramMyAcEInvoiceEmailScheduleM.DocumentDate
        myDR("DocumentCardID") = paramMyAcEInvoiceEmailScheduleM.DocumentCardID
        myDR("DocumentNumber") = paramMyAcEInvoiceEmailScheduleM.DocumentNumber
        myDR("ReferenceNumber") = paramMyAcEInvoiceEmailScheduleM.ReferenceNumber

        myDR("IsActive") = paramMyAcEInvoiceEmailScheduleM.IsActive
        myDR("AcCompanyID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyID

        myDR("AcCompanyEmailSettingID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailSettingID
        myDR("AcCompanyEmailMessageID") = paramMyAcEInvoiceEmailScheduleM.AcCompanyEmailMessageID
        myDR("Email_TO") = paramMyAcEInvoiceEmailScheduleM.Email_TO
        myDR("Email_CC") = paramMyAcEInvoiceEmailScheduleM.Email_CC
        myDR("Email_BCC") = paramMyAcEInvoiceEmailScheduleM.Email_BCC

        myDR("AcObjectID") = paramMyAcEInvoiceEmailScheduleM.AcObjectID
        myDR("AcReportFormatID") = paramMyAcEInvoiceEmailScheduleM.AcReportFormatID
        myDR("ScheduleDateFrom") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateFrom
        myDR("ScheduleDateTo") = paramMyAcEInvoiceEmailScheduleM.ScheduleDateTo
        myDR("AcUserID") = paramMyAcEInvoiceEmailScheduleM.AcUserID

        myDR("CreateBy") = paramMyAcEInvoiceEmailScheduleM.CreateBy
        myDR("CreateDate") = paramMyAcEInvoiceEmailScheduleM.CreateDate
        myDR("EditBy") = paramMyAcEInvoiceEmailScheduleM.EditBy
        myDR("EditDate") = paramMyAcEInvoiceEmailScheduleM.EditDate
        myDR("Stamp") = paramMyAcEInvoiceEmailScheduleM.Stamp

        myDt.Rows.Add(myDR)

        ' Write DT_D
        For Each myAcEInvoiceEmailScheduleD As ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD In paramMyAcEInvoiceEmailScheduleD
          Dim myDR_D As DataRow = Nothing
          myDR_D = myDt_D.NewRow
          myDR_D("AcEInvoiceEmailScheduleDID") = myAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleDID
          myDR_D("AcEInvoiceEmailScheduleMID") = myAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
          myDR_D("ItemNo") = myAcEInvoiceEmailScheduleD.ItemNo
          myDR_D("ItemDisplaySeq") = myAcEInvoiceEmailScheduleD.ItemDisplaySeq
          myDR_D("AcCompanyID") = myAcEInvoiceEmailScheduleD.AcCompanyID

          myDR_D("ScheduleDate") = myAcEInvoiceEmailScheduleD.ScheduleDate
          myDR_D("ScheduleDateTime") = myAcEInvoiceEmailScheduleD.ScheduleDateTime
          myDR_D("Report_AsAtDate") = myAcEInvoiceEmailScheduleD.Report_AsAtDate
          myDR_D("Report_DateFrom") = myAcEInvoiceEmailScheduleD.Report_DateFrom
          myDR_D("Report_DateTo") = myAcEInvoiceEmailScheduleD.Report_DateTo

          ' The attachment bytes and every processing timestamp are stored as DBNull. The send
          ' pass fills EmailProcessDate through EmailSendEndDate after it attempts the email.
          myDR_D("FileAttachment") = DBNull.Value
          myDR_D("FileNameAttachment") = myAcEInvoiceEmailScheduleD.FileNameAttachment
          myDR_D("FileIsPasswordProtected") = myAcEInvoiceEmailScheduleD.FileIsPasswordProtected
          myDR_D("FilePassword") = myAcEInvoiceEmailScheduleD.FilePassword
          myDR_D("EmailSubject") = myAcEInvoiceEmailScheduleD.EmailSubject
          myDR_D("EmailMessageBodyMode") = myAcEInvoiceEmailScheduleD.EmailMessageBodyMode
          myDR_D("EmailMessageBodyPlainText") = myAcEInvoiceEmailScheduleD.EmailMessageBodyPlainText
          myDR_D("EmailMessageBodyHTML") = myAcEInvoiceEmailScheduleD.EmailMessageBodyHTML
          myDR_D("EmailProcessStatus") = myAcEInvoiceEmailScheduleD.EmailProcessStatus
          myDR_D("EmailProcessBy") = myAcEInvoiceEmailScheduleD.EmailProcessBy
          myDR_D("EmailProcessMethod") = myAcEInvoiceEmailScheduleD.EmailProcessMethod
          myDR_D("EmailProcessDate") = DBNull.Value
          myDR_D("EmailProcessDateTime") = DBNull.Value
          myDR_D("EmailSendStartDate") = DBNull.Value
          myDR_D("EmailSendEndDate") = DBNull.Value
          myDR_D("EmailProcessLog") = myAcEInvoiceEmailScheduleD.EmailProcessLog
          myDR_D("EmailMessageFile") = DBNull.Value
          myDR_D("EmailRetrySendCount") = myAcEInvoiceEmailScheduleD.EmailRetrySendCount
          myDR_D("AcEmailBatchID") = myAcEInvoiceEmailScheduleD.AcEmailBatchID
          myDR_D("CreateBy") = myAcEInvoiceEmailScheduleD.CreateBy
          myDR_D("CreateDate") = myAcEInvoiceEmailScheduleD.CreateDate
          myDR_D("EditBy") = myAcEInvoiceEmailScheduleD.EditBy
          myDR_D("EditDate") = myAcEInvoiceEmailScheduleD.EditDate
          myDR_D("Stamp") = myAcEInvoiceEmailScheduleD.Stamp
          myDR_D("EnableEmailSendWithEmptyData") = myAcEInvoiceEmailScheduleD.EnableEmailSendWithEmptyData
          myDt_D.Rows.Add(myDR_D)
        Next

        ' Report query rows reference the master by AcEInvoiceEmailScheduleMID and keep the ItemNo
        ' of the detail they belong to.
        For Each myAcEInvoiceEmailScheduleDReportQuery As ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery In paramMyAcEInvoiceEmailScheduleDReportQuery
          Dim myDR_D_DataSource As DataRow = Nothing
          myDR_D_DataSource = myDt_D_DataSource.NewRow
          myDR_D_DataSource("AcEInvoiceEmailScheduleDReportQueryID") = myAcEInvoiceEmailScheduleDReportQuery.AcEInvoiceEmailScheduleDReportQueryID
          myDR_D_DataSource("AcEInvoiceEmailScheduleMID") = myAcEInvoiceEmailScheduleDReportQuery.AcEInvoiceEmailScheduleMID
          myDR_D_DataSource("ItemNo") = myAcEInvoiceEmailScheduleDReportQuery.ItemNo
          myDR_D_DataSource("ItemDisplaySeq") = myAcEInvoiceEmailScheduleDReportQuery.ItemDisplaySeq
          myDR_D_DataSource("DataSourceName") = myAcEInvoiceEmailScheduleDReportQuery.DataSourceName
          myDR_D_DataSource("DataSourceQuery") = myAcEInvoiceEmailScheduleDReportQuery.DataSourceQuery
          myDR_D_DataSource("DataSourceQueryPartialBinded") = myAcEInvoiceEmailScheduleDReportQuery.DataSourceQueryPartialBinded
          myDR_D_DataSource("DataSourceQueryRaw") = myAcEInvoiceEmailScheduleDReportQuery.DataSourceQueryRaw
          myDR_D_DataSource("DataSourceObject") = myAcEInvoiceEmailScheduleDReportQuery.DataSourceObject
          myDR_D_DataSource("AcCompanyID") = myAcEInvoiceEmailScheduleDReportQuery.AcCompanyID
          myDR_D_DataSource("CreateBy") = myAcEInvoiceEmailScheduleDReportQuery.CreateBy
          myDR_D_DataSource("CreateDate") = myAcEInvoiceEmailScheduleDReportQuery.CreateDate
          myDR_D_DataSource("EditBy") = myAcEInvoiceEmailScheduleDReportQuery.EditBy
          myDR_D_DataSource("EditDate") = myAcEInvoiceEmailScheduleDReportQuery.EditDate
          myDR_D_DataSource("Stamp") = myAcEInvoiceEmailScheduleDReportQuery.Stamp
          myDt_D_DataSource.Rows.Add(myDR_D_DataSource)
        Next

        ' Inserts run in this order: master, then details, then report queries. Child rows are
        ' written after the master whose ID they carry.
        myDa.Update(myDt)
        myDa_D.Update(myDt_D)
        myDa_D_DataSource.Update(myDt_D_DataSource)

      End Using

      ' Reached only when all three Update calls return without an exception.
      Result = True

    Catch ex As Exception
      ' paramError is written only on failure. On success the caller's value is left unchanged.
      paramError = ex.Message
      Result = False
    End Try

    Return Result
  End Function

  ''' <summary>
  ''' Builds the report query rows for one schedule detail and appends them to the ByRef list. The
  ''' first row holds a constant SELECT for the report parameters together with the whole serialized
  ''' report dataset. It is followed by one row per registered data source: the four standard ones,
  ''' plus any custom ones when the company enables custom queries.
  ''' </summary>
  Private Function DoGenerate_AcEInvoiceEmailScheduleDReportQuery(ByRef paramAcEInvoiceEmailScheduleDReportQueryList As List(Of ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery),
                                                                  paramAcEInvoiceEmailScheduleD As ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD,
                                                                  paramAcEInvoiceEmailScheduleM As ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM) As Boolean
    Dim Result As Boolean = False

    ' Generate data source for ReportParams and MasterData
    Dim myDsReport As New DataSet("DSReport")
    ' A single-row parameter table: an empty filter, the detail's report date range, and
    ' IsDuplicatedCopy "N".
    Dim myDtReportParams As New DataTable(FTableReportParams)
    With myDtReportParams
      .Columns.Add("FilterString", GetType(String))
      .Columns.Add("DateFrom", GetType(DateTime))
      .Columns.Add("DateTo", GetType(DateTime))
      .Columns.Add("IsDuplicatedCopy", GetType(String))
    End With

    Dim myDr As DataRow = myDtReportParams.NewRow
    myDr("FilterString") = String.Empty
    myDr("DateFrom") = paramAcEInvoiceEmailScheduleD.Report_DateFrom
    myDr("DateTo") = paramAcEInvoiceEmailScheduleD.Report_DateTo
    myDr("IsDuplicatedCopy") = "N"
    myDtReportParams.Rows.Add(myDr)

    ' Turns the parameter row into a one-row SELECT over AcUtilDual, with each column cast to a
    ' SQL type that matches its .NET type.
    Dim sqlConstParamByRow As New StringBuilder
    Dim sqlCounter As Integer = 1

    ' The table always has four columns here, so this branch always runs.
    If myDr.Table.Columns.Count > 0 Then
      sqlConstParamByRow.AppendLine("SELECT ")
      For Each myParamRow As DataColumn In myDr.Table.Columns

        ' DateFrom and DateTo are DateTime columns, which equals Date in VB, so they take this
        ' branch. The value is cut to yyyy-MM-dd, which drops any time of day.
        If myParamRow.DataType Is GetType(Date) Then
          sqlConstParamByRow.AppendFormat("CAST('{0}' AS DATETIME)", Convert.ToDateTime(myDr(myParamRow)).ToString("yyyy-MM-dd"))
        ElseIf myParamRow.DataType Is GetType(Integer) Then
          sqlConstParamByRow.AppendFormat("CAST('{0}' AS INTEGER)", myDr(myParamRow).ToString())
        ElseIf myParamRow.DataType Is GetType(Decimal) Then
          sqlConstParamByRow.AppendFormat("CAST('{0}' AS NUMERIC(18,2))", myDr(myParamRow).ToString())
        ElseIf myParamRow.DataType Is GetType(String) Then
          ' FilterString and IsDuplicatedCopy land here, and the text is placed inside quotes as
          ' it stands. The result looks like SELECT CAST('' AS NVARCHAR(100)) AS FilterString,
          ' CAST('yyyy-MM-dd' AS DATETIME) AS DateFrom, CAST('yyyy-MM-dd' AS DATETIME) AS DateTo,
          ' CAST('N' AS NVARCHAR(100)) AS IsDuplicatedCopy FROM AcUtilDual.
          sqlConstParamByRow.AppendFormat("CAST('{0}' AS NVARCHAR(100))", myDr(myParamRow).ToString())
        Else
          ' Fallback for column types not listed above: the value is quoted with no cast.
          sqlConstParamByRow.AppendFormat("'{0}'", myDr(myParamRow).ToString())
        End If

        sqlConstParamByRow.Append(" AS ")
        sqlConstParamByRow.Append(myParamRow.ColumnName)

        ' sqlCounter starts at 1. With four columns, commas follow columns 1 to 3 and none follows
        ' the last.
        If sqlCounter < myDr.Table.Columns.Count Then
          sqlConstParamByRow.Append(", ")
        End If
        sqlConstParamByRow.AppendLine("")
        sqlCounter += 1
      Next
      sqlConstParamByRow.AppendLine("FROM AcUtilDual")
    End If

    ' Generate data source for detail datasets
    Dim myDtReportDataSource As New DataTable(FTableReportDataSource)
    With myDtReportDataSource
      .Columns.Add("ItemNo", GetType(Integer))
      .Columns.Add("DataSourceName", GetType(String))
      .Columns.Add("DataSourceQuery", GetType(String))
      .Columns.Add("DateFrom", GetType(Date))
      .Columns.Add("DateTo", GetType(Date))
      .Columns.Add("AsAtDate", GetType(Date))
      .Columns.Add("DataSourceQueryFullBind", GetType(String))
      .Columns.Add("DataSourceQueryRaw", GetType(String))
    End With

    ' Four logical data sources, each paired with a default stored procedure name. The sender sets
    ' its has-data flag only from the source named "MasterData", so this name matters to sending.
    Dim MasterTable As String = "MasterData"
    Dim MasterView As String = "pfims72000AcCusAdjustmentM"

    Dim DetailsTable1 As String = "DetailData"
    Dim DetailsView1 As String = "pfims72000AcCusAdjustmentD"

    Dim DetailsTable2 As String = "MatchDocumentData"
    Dim DetailsView2 As String = "pfims72000AcCusAdjustmentAs"

    Dim DetailsTable3 As String = "GSTSummaryData"
    Dim DetailsView3 As String = "pfims72000AcCusAdjustmentMGSTSummary"

    ' When the company has custom report queries enabled, each procedure name is looked up again.
    ' The lookup gets the report object, the logical table and the default name.
    Dim EnableRptCustomQuery As Boolean = SmartEInvoiceEmailScheduleManager.EnableReportCustomQuery(Me.AcCompanyID, myDBConnection)

    If EnableRptCustomQuery Then
      MasterView = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, MasterTable, MasterView, myDBConnection)
      DetailsView1 = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DetailsTable1, DetailsView1, myDBConnection)
      DetailsView2 = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DetailsTable2, DetailsView2, myDBConnection)
      DetailsView3 = SmartEInvoiceEmailScheduleManager.GetReportStoredProcName(FReportObjectID, DetailsTable3, DetailsView3, myDBConnection)
    End If


    ' The same document number is used for both BETWEEN bounds, so the filter selects a single
    ' AcCusAdjustmentMID.
    Dim myFilterCriteria As New SymeTra("AcCusAdjustmentMID BETWEEN @DocumentNo#s AND @DocumentNo#s")
    myFilterCriteria.SetParameter("DocumentNo", paramAcEInvoiceEmailScheduleM.DocumentNumber, True)
    ' Generated once and handed to every command below as the FilterCriteria text argument.
    Dim myFilterCriteriaScript As String = myFilterCriteria.GenerateScript(False)

    ' Each data source command runs its procedure with the same six arguments: the filter,
    ' IsFiltered "Y", an empty customer filter with CustomerIsFiltered "N", and the detail's
    ' report date range.
    Dim MasterCommand As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @DateFrom#d, @DateTo#d ", MasterView))

    MasterCommand.SetParameter("FilterCriteria", myFilterCriteriaScript, True)
    MasterCommand.SetParameter("IsFiltered", "Y", True)
    MasterCommand.SetParameter("CustomerFilter", String.Empty, True)
    MasterCommand.SetParameter("CustomerIsFiltered", "N", True)
    MasterCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
    MasterCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)

    ' Same arguments as the master command. Only the procedure name differs.
    Dim DetailsCommand1 As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @DateFrom#d, @DateTo#d ", DetailsView1))

    DetailsCommand1.SetParameter("FilterCriteria", myFilterCriteriaScript, True)
    DetailsCommand1.SetParameter("IsFiltered", "Y", True)
    DetailsCommand1.SetParameter("CustomerFilter", String.Empty, True)
    DetailsCommand1.SetParameter("CustomerIsFiltered", "N", True)
    DetailsCommand1.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
    DetailsCommand1.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)

    Dim DetailsCommand2 As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @DateFrom#d, @DateTo#d ", DetailsView2))

    DetailsCommand2.SetParameter("FilterCriteria", myFilterCriteriaScript, True)
    DetailsCommand2.SetParameter("IsFiltered", "Y", True)
    DetailsCommand2.SetParameter("CustomerFilter", String.Empty, True)
    DetailsCommand2.SetParameter("CustomerIsFiltered", "N", True)
    DetailsCommand2.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
    DetailsCommand2.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)

    Dim DetailsCommand3 As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @DateFrom#d, @DateTo#d ", DetailsView3))

    DetailsCommand3.SetParameter("FilterCriteria", myFilterCriteriaScript, True)
    DetailsCommand3.SetParameter("IsFiltered", "Y", True)
    DetailsCommand3.SetParameter("CustomerFilter", String.Empty, True)
    DetailsCommand3.SetParameter("CustomerIsFiltered", "N", True)
    DetailsCommand3.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
    DetailsCommand3.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)

    ' Generate data source standard
    SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDtReportDataSource, 1, MasterTable, MasterCommand.GenerateScriptWithoutDateBinding, MasterCommand.GenerateScript(False), MasterCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
    SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDtReportDataSource, 2, DetailsTable1, DetailsCommand1.GenerateScriptWithoutDateBinding, DetailsCommand1.GenerateScript(False), DetailsCommand1.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
    SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDtReportDataSource, 3, DetailsTable2, DetailsCommand2.GenerateScriptWithoutDateBinding, DetailsCommand2.GenerateScript(False), DetailsCommand2.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
    SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDtReportDataSource, 4, DetailsTable3, DetailsCommand3.GenerateScriptWithoutDateBinding, DetailsCommand3.GenerateScript(False), DetailsCommand3.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)


    ' Custom data sources are added after the four standard ones, using the ItemNo and
    ' DataSourceName from the configuration rows and the same six arguments.
    If EnableRptCustomQuery Then
      ' Register report custom data source
      Dim myDtReportCustomDataSource As DataTable = SmartEInvoiceEmailScheduleManager.GetReportCustomDataSource(FReportObjectID, myDBConnection)
      For Each myDr2 As DataRow In myDtReportCustomDataSource.Rows
        ' Convert.ToInt32 throws on a DBNull ItemNo. This method has no handler, so the exception
        ' goes up to DoSyncData.
        Dim ItemNo As Integer = Convert.ToInt32(myDr2("ItemNo"))
        Dim CustomQueryName As String = myDr2("CustomQueryName").ToString
        Dim DataSourceName As String = myDr2("DataSourceName").ToString

        Dim myItemCommand As New SymeTra(String.Format("exec [{0}] @FilterCriteria#s, @IsFiltered#s, @CustomerFilter#s, @CustomerIsFiltered#s, @DateFrom#d, @DateTo#d ", CustomQueryName))

        myItemCommand.SetParameter("FilterCriteria", myFilterCriteriaScript, True)
        myItemCommand.SetParameter("IsFiltered", "Y", True)
        myItemCommand.SetParameter("CustomerFilter", String.Empty, True)
        myItemCommand.SetParameter("CustomerIsFiltered", "N", True)
        myItemCommand.SetParameter("DateFrom", paramAcEInvoiceEmailScheduleD.Report_DateFrom)
        myItemCommand.SetParameter("DateTo", paramAcEInvoiceEmailScheduleD.Report_DateTo)

        SmartEInvoiceEmailScheduleManager.RegisterReportDataSource(myDtReportDataSource, ItemNo, DataSourceName, myItemCommand.GenerateScriptWithoutDateBinding, myItemCommand.GenerateScript(False), myItemCommand.SQL, paramAcEInvoiceEmailScheduleD.Report_DateFrom.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value, paramAcEInvoiceEmailScheduleD.Report_DateTo.Value)
      Next
    End If

    ' The tables are added only after all registrations, so the serialized snapshot holds every
    ' data source row.
    myDsReport.Tables.Add(myDtReportParams)
    myDsReport.Tables.Add(myDtReportDataSource)

    Dim mySerializeReportDataset As New SerializeReportDataset
    mySerializeReportDataset.DsReport = myDsReport

    Dim myAcEInvoiceEmailScheduleDReportQuery As New ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
    ' Display sequence: the ReportParams row gets 1 and the data sources follow in table order.
    ' With only the four standard sources, they get 2 to 5.
    Dim sequence As Integer = 1
    With myAcEInvoiceEmailScheduleDReportQuery
      .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
      .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
      ' ItemNo copies the detail's ItemNo. The sender fetches report data sources by schedule
      ' master ID plus ItemNo.
      .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
      .ItemDisplaySeq = sequence
      .DataSourceName = FTableReportParams
      ' The parameter SELECT has nothing to bind, so the same text fills all three query fields.
      .DataSourceQuery = sqlConstParamByRow.ToString
      .DataSourceQueryPartialBinded = sqlConstParamByRow.ToString
      .DataSourceQueryRaw = sqlConstParamByRow.ToString
      ' The dataset is serialized to XML, encoded as UTF-8 bytes and then compressed. A reader has
      ' to undo these steps in reverse order.
      .DataSourceObject = SmartLib.Compress(Text.Encoding.UTF8.GetBytes(ValbeRo.GenericXmlSerializer.SerializeObject(Of SerializeReportDataset)(mySerializeReportDataset)))
      .AcCompanyID = paramAcEInvoiceEmailScheduleM.AcCompanyID
      .CreateBy = paramAcEInvoiceEmailScheduleM.CreateBy
      .CreateDate = paramAcEInvoiceEmailScheduleM.CreateDate
      .EditBy = paramAcEInvoiceEmailScheduleM.EditBy
      .EditDate = paramAcEInvoiceEmailScheduleM.EditDate
      .Stamp = 0
    End With
    paramAcEInvoiceEmailScheduleDReportQueryList.Add(myAcEInvoiceEmailScheduleDReportQuery)

    ' Detail rows are collected first and appended afterwards, so the ReportParams row stays first
    ' in the caller's list.
    Dim myD As List(Of ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery) = New List(Of ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)

    For Each myDr1 As DataRow In myDtReportDataSource.Rows
      Dim ItemNo As Integer = Convert.ToInt32(myDr1("ItemNo"))
      Dim DataSourceName As String = myDr1("DataSourceName").ToString
      Dim DataSourceQuery As String = myDr1("DataSourceQuery").ToString
      Dim DataSourceQueryFullBind As String = myDr1("DataSourceQueryFullBind").ToString
      Dim DataSourceQueryRaw As String = myDr1("DataSourceQueryRaw").ToString

      sequence = sequence + 1
      Dim myAcEInvoiceEmailScheduleDReportQueryDetailBind As New ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery
      With myAcEInvoiceEmailScheduleDReportQueryDetailBind
        .AcEInvoiceEmailScheduleDReportQueryID = Guid.NewGuid.ToString
        .AcEInvoiceEmailScheduleMID = paramAcEInvoiceEmailScheduleD.AcEInvoiceEmailScheduleMID
        .ItemNo = paramAcEInvoiceEmailScheduleD.ItemNo
        .ItemDisplaySeq = sequence
        .DataSourceName = DataSourceName
        ' The names cross over here: DataSourceQuery takes the table's DataSourceQueryFullBind
        ' column, and DataSourceQueryPartialBinded takes its DataSourceQuery column.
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
      myD.Add(myAcEInvoiceEmailScheduleDReportQueryDetailBind)
    Next
    paramAcEInvoiceEmailScheduleDReportQueryList.AddRange(myD)

    Return Result
  End Function

  ''' <summary>
  ''' Sends every pending schedule that is due. One connection serves the whole run. Each schedule
  ''' is handled in its own Try, so a failure records FAILED on that row and the loop goes on. The
  ''' outer Catch covers setup failures and marks the sync Failed.
  ''' </summary>
  Private Function DoSendScheduledEInvoiceEmail() As Boolean
    Dim Result As Boolean

    Dim myDt As New DataTable
    ' Shared by every adapter in this method. It is opened once and closed in Finally.
    Dim myUploadConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

    Try
      myUploadConnection.Open()

      ' The procedure receives the current time plus the type, task, project and company. Which
      ' schedules count as pending is decided inside the procedure.
      Dim mySQL As String = "EXEC pfGetPendingScheduledEInvoiceEmail @ScheduleDateTime, @DocumentType, @AcEInvoiceTaskMID, @AcEInvoiceProjectMID, @AcCompanyID"
      Using myDa As New SqlClient.SqlDataAdapter(mySQL, myUploadConnection)
        myDa.SelectCommand.CommandType = CommandType.Text
        ' A 600-second timeout is used for this and every later query in the loop.
        myDa.SelectCommand.CommandTimeout = 600
        myDa.SelectCommand.Parameters.AddWithValue("ScheduleDateTime", Now)
        myDa.SelectCommand.Parameters.AddWithValue("DocumentType", FDocumentType)
        myDa.SelectCommand.Parameters.AddWithValue("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString)
        myDa.SelectCommand.Parameters.AddWithValue("AcEInvoiceProjectMID", Me.AcEInvoiceProjectMID)
        myDa.SelectCommand.Parameters.AddWithValue("AcCompanyID", Me.AcCompanyID)
        myDa.Fill(myDt)
      End Using

      Dim ProgressCount As Integer = 0
      Dim ProgressTotalCount As Integer = myDt.Rows.Count

      ' The progress bar is scaled to the number of pending schedules and moves one step per
      ' schedule.
      pbarMaster.Position = 0
      pbarMaster.Properties.Maximum = ProgressTotalCount

      For Each myDR As DataRow In myDt.Rows
        Dim myAcCompanyID As String = myDR("AcCompanyID").ToString
        Dim myAcEInvoiceEmailScheduleMID As String = myDR("AcEInvoiceEmailScheduleMID").ToString
        Dim myScheduleDateTime As Date = Convert.ToDateTime(myDR("ScheduleDateTime"))
        Dim myReportTitle As String = myDR("ReportTitle").ToString
        Dim myDocumentNumber As String = myDR("DocumentNumber").ToString
        Dim myDocumentType As String = myDR("DocumentType").ToString
        ' Only the exact text "Y" turns the flag on. "N", any other value, or DBNull (which
        ' becomes an empty string) gives False.
        Dim myEnableEmailSendWithEmptyData As Boolean = IIf(myDR("EnableEmailSendWithEmptyData").ToString = "Y", True, False)
        Dim myHasData As Boolean = False

        Dim myProcLogStart As Date = Now
        ProgressCount = ProgressCount + 1

        lblProgress.Text = String.Format("Sending scheduled email: {0} scheduled on {1} for report [{2}]...[{3}/{4}]", myAcEInvoiceEmailScheduleMID, myScheduleDateTime.ToString("yyyy-MM-dd HH:mm:ss"), myReportTitle, ProgressCount.ToString, ProgressTotalCount.ToString)
        DoAddLog(lblProgress.Text)
        pbarMaster.Position += 1
        ' Lets the form repaint the label and progress bar during the long synchronous loop.
        Application.DoEvents()

        ' Process report
        Dim emailScheduler As New SmartEInvoiceEmailScheduleManager(myDR)

        Try

          DoAddLog($"  Document Number: {myDocumentNumber} Document Type: {myDocumentType}")

          ' Load email report data sources
          DoAddLog("  Preparing email data sources...[1/9]")

          ' Loads the report query rows that DoGenerate_AcEInvoiceEmailScheduleDReportQuery stored
          ' for this schedule item.
          Dim mySQL_EmailReportDataSource As String = "EXEC pfGetPendingScheduledEInvoiceEmailReportDataSource @AcEInvoiceEmailScheduleMID, @ItemNo, @AcCompanyID"
          Dim myDtEmailReportDataSource As New DataTable
          Using myDa As New SqlClient.SqlDataAdapter(mySQL_EmailReportDataSource, myUploadConnection)
            myDa.SelectCommand.CommandType = CommandType.Text
            myDa.SelectCommand.CommandTimeout = 600
            myDa.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", emailScheduler.EmailHeader.AcEInvoiceEmailScheduleMID)
            myDa.SelectCommand.Parameters.AddWithValue("ItemNo", emailScheduler.EmailHeader.ItemNo)
            myDa.SelectCommand.Parameters.AddWithValue("AcCompanyID", emailScheduler.EmailHeader.AcCompanyID)
            myDa.Fill(myDtEmailReportDataSource)
          End Using
          emailScheduler.DoAddEmailReportDataSources(myDtEmailReportDataSource)

          ' Fill master DT
          DoAddLog("  Preparing report dataset (Company Profile)...[2/9]")
          Dim myD_CompanyProfile As DataTable
          ' The company and user profile queries are parameterized and feed the standard report
          ' tables added below.
          Dim mySQL_CompanyProfile As String = "SELECT a.* FROM Acvw_StdRptCompanyProfile a WHERE a.AcCompanyID = @AcCompanyID"
          myD_CompanyProfile = New DataTable
          Using cmd As New SqlClient.SqlDataAdapter(mySQL_CompanyProfile, myUploadConnection)
            cmd.SelectCommand.CommandType = CommandType.Text
            cmd.SelectCommand.CommandTimeout = 600
            cmd.SelectCommand.Parameters.AddWithValue("AcCompanyID", emailScheduler.EmailHeader.AcCompanyID)
            cmd.Fill(myD_CompanyProfile)
          End Using

          DoAddLog("  Preparing report dataset (User Profile)...[3/9]")
          Dim myD_UserProfile As DataTable
          Dim mySQL_UserProfile As String = "SELECT AcUserID, AcUserName FROM AcUser WHERE AcUserID = @AcUserID"
          myD_UserProfile = New DataTable
          Using cmd As New SqlClient.SqlDataAdapter(mySQL_UserProfile, myUploadConnection)
            cmd.SelectCommand.CommandType = CommandType.Text
            cmd.SelectCommand.CommandTimeout = 600
            cmd.SelectCommand.Parameters.AddWithValue("AcUserID", emailScheduler.EmailHeader.AcUserID)
            cmd.Fill(myD_UserProfile)
          End Using

          ' Fill standard DT
          emailScheduler.DoAddReportData_CompanyProfile(myD_CompanyProfile, "Company Profile")
          emailScheduler.DoAddReportData_UserProfile(myD_UserProfile, "User Profile")

          ' Fill report or master parameters DT
          DoAddLog("  Preparing report dataset (Report Parameters)...[4/9]")
          ' The manager builds ReportParams itself. That is why the loop below skips that data
          ' source.
          emailScheduler.DoAddReportData_ReportParams()

          ' Fill report dataset
          DoAddLog("  Preparing report dataset (Report Data Sources)...[5/9]")
          For Each myDataSource As SmartEInvoiceEmailScheduleReportDataSource In emailScheduler.EmailReportDataSource
            ' Compared by literal name. It has to equal FTableReportParams, or the parameter
            ' SELECT would also run as a data table.
            If Not myDataSource.DataSourceName.Equals("ReportParams") Then
              Dim myDtd As New DataTable()
              Dim mySQLd As String = myDataSource.DataSourceQuery
              ' The stored query text runs exactly as it is. All argument values are already
              ' written into it.
              Using cmd As New SqlClient.SqlDataAdapter(mySQLd, myUploadConnection)
                cmd.SelectCommand.CommandType = CommandType.Text
                cmd.SelectCommand.CommandTimeout = 600
                ' No parameters in data binding
                cmd.Fill(myDtd)
              End Using

              ' Only a MasterData result with at least one row counts as data. Rows in the detail,
              ' match-document or GST summary sources do not.
              If myDataSource.DataSourceName.Equals("MasterData") AndAlso myDtd.Rows.Count > 0 Then
                myHasData = True
              End If

              emailScheduler.DoAddReportData(myDtd, myDataSource.DataSourceName)
            End If
          Next

          ' Build report
          DoAddLog("  Preparing report...[6/9]")
          ' Order matters: all report tables are added first, the report is built from them, and
          ' only then is it emailed.
          emailScheduler.DoReport_Build()

          ' Send email
          DoAddLog("  Sending email...[7/9]")
          ' Both flags are passed, so the manager can decide whether an empty report is still
          ' sent.
          emailScheduler.DoReport_SendEmail(myEnableEmailSendWithEmptyData, myHasData)

          ' Update processed status to database
          DoAddLog("  Saving record state...[8/9]")
          Dim myDt_EmailScheduleD As New DataTable()
          ' Re-reads the detail row by schedule master ID and ItemNo. The command builder derives
          ' the UPDATE from this single-table SELECT.
          Dim mySQL_EmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
          Using cmd As New SqlClient.SqlDataAdapter(mySQL_EmailScheduleD, myUploadConnection)
            cmd.SelectCommand.CommandType = CommandType.Text
            cmd.SelectCommand.CommandTimeout = 600
            cmd.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", emailScheduler.EmailHeader.AcEInvoiceEmailScheduleMID)
            cmd.SelectCommand.Parameters.AddWithValue("ItemNo", emailScheduler.EmailHeader.ItemNo)
            Dim cb = New SqlClient.SqlCommandBuilder(cmd)
            cmd.Fill(myDt_EmailScheduleD)
            ' If the detail row no longer exists, nothing is written and the schedule is still
            ' logged as completed.
            If myDt_EmailScheduleD.Rows.Count > 0 Then
              Dim myDr_EmailScheduleD As DataRow = myDt_EmailScheduleD.Rows(0)

              ' Write file and file name to detail table
              If Not emailScheduler.EmailHeader.FileNameAttachment Is Nothing Then
                ' The stored name is cut to its first 100 characters, so a 130-character name
                ' keeps only characters 1 to 100.
                If emailScheduler.EmailHeader.FileNameAttachment.Length > 100 Then
                  myDr_EmailScheduleD("FileNameAttachment") = emailScheduler.EmailHeader.FileNameAttachment.Substring(0, 100)
                Else
                  myDr_EmailScheduleD("FileNameAttachment") = emailScheduler.EmailHeader.FileNameAttachment
                End If

              End If
              myDr_EmailScheduleD("EmailSubject") = emailScheduler.EmailHeader.EmailSubject
              myDr_EmailScheduleD("EmailMessageBodyMode") = emailScheduler.EmailHeader.EmailMessageBodyMode
              myDr_EmailScheduleD("EmailMessageBodyPlainText") = emailScheduler.EmailHeader.EmailMessageBodyPlainText
              myDr_EmailScheduleD("EmailMessageBodyHTML") = emailScheduler.EmailHeader.EmailMessageBodyHTML
              ' SUCCESS is recorded even when the email was skipped for empty data. Only
              ' EmailProcessLog tells the two cases apart.
              myDr_EmailScheduleD("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.SUCCESS.ToString
              myDr_EmailScheduleD("EmailProcessBy") = FProcessBy
              ' AUTO is recorded only for an AUTO trigger. Every other trigger method is recorded
              ' as MANUAL.
              If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                myDr_EmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
              Else
                myDr_EmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
              End If
              ' Start times come from the moment this schedule's processing began, and the end
              ' time is taken when the row is written.
              myDr_EmailScheduleD("EmailProcessDate") = myProcLogStart.Date
              myDr_EmailScheduleD("EmailProcessDateTime") = myProcLogStart
              myDr_EmailScheduleD("EmailSendStartDate") = myProcLogStart
              myDr_EmailScheduleD("EmailSendEndDate") = Now
              ' "Sent" is logged when sending with empty data is enabled or MasterData had rows.
              ' Otherwise the log records that no email was sent.
              If myEnableEmailSendWithEmptyData = True Then
                myDr_EmailScheduleD("EmailProcessLog") = "Email sent successfully."

              ElseIf myHasData = True Then
                myDr_EmailScheduleD("EmailProcessLog") = "Email sent successfully."
              Else
                myDr_EmailScheduleD("EmailProcessLog") = "No email sent due to empty data."
              End If

              ' A successful pass resets the retry count to zero.
              myDr_EmailScheduleD("EmailRetrySendCount") = 0
              myDr_EmailScheduleD("AcEmailBatchID") = emailScheduler.EmailHeader.FileBatchID

              cmd.Update(myDt_EmailScheduleD)
            End If
          End Using

          DoAddLog("  Process completed.[9/9]")
        Catch ex As Exception
          ' An exception in any step for this schedule is logged and added to SyncErrorLog. The
          ' detail row is then marked FAILED and the loop moves to the next schedule.
          DoAddLog(ex.Message)
          SyncErrorLog.AppendLine(ex.Message)

          ' Update processed status to database
          Dim myDt_EmailScheduleD As New DataTable()
          Dim mySQL_EmailScheduleD As String = "SELECT * FROM AcEInvoiceEmailScheduleD WHERE AcEInvoiceEmailScheduleMID = @AcEInvoiceEmailScheduleMID AND ItemNo = @ItemNo"
          Using cmd As New SqlClient.SqlDataAdapter(mySQL_EmailScheduleD, myUploadConnection)
            cmd.SelectCommand.CommandType = CommandType.Text
            cmd.SelectCommand.CommandTimeout = 600
            cmd.SelectCommand.Parameters.AddWithValue("AcEInvoiceEmailScheduleMID", emailScheduler.EmailHeader.AcEInvoiceEmailScheduleMID)
            cmd.SelectCommand.Parameters.AddWithValue("ItemNo", emailScheduler.EmailHeader.ItemNo)
            Dim cb = New SqlClient.SqlCommandBuilder(cmd)
            cmd.Fill(myDt_EmailScheduleD)
            If myDt_EmailScheduleD.Rows.Count > 0 Then
              Dim myDr_EmailScheduleD As DataRow = myDt_EmailScheduleD.Rows(0)
              If Not emailScheduler.EmailHeader.FileNameAttachment Is Nothing Then
                If emailScheduler.EmailHeader.FileNameAttachment.Length > 100 Then
                  myDr_EmailScheduleD("FileNameAttachment") = emailScheduler.EmailHeader.FileNameAttachment.Substring(0, 100)
                Else
                  myDr_EmailScheduleD("FileNameAttachment") = emailScheduler.EmailHeader.FileNameAttachment
                End If
              End If

              myDr_EmailScheduleD("EmailSubject") = emailScheduler.EmailHeader.EmailSubject
              myDr_EmailScheduleD("EmailMessageBodyMode") = emailScheduler.EmailHeader.EmailMessageBodyMode
              myDr_EmailScheduleD("EmailMessageBodyPlainText") = emailScheduler.EmailHeader.EmailMessageBodyPlainText
              myDr_EmailScheduleD("EmailMessageBodyHTML") = emailScheduler.EmailHeader.EmailMessageBodyHTML
              ' Same fields as the success path, but with FAILED status and the exception message
              ' in the log.
              myDr_EmailScheduleD("EmailProcessStatus") = SmartEmailScheduleManager.SystemEmailProcessStatus.FAILED.ToString
              myDr_EmailScheduleD("EmailProcessBy") = FProcessBy
              If SyncTriggerMethod = SyncTriggerMethodEnum.AUTO Then
                myDr_EmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.AUTO.ToString
              Else
                myDr_EmailScheduleD("EmailProcessMethod") = SmartEmailScheduleManager.SystemEmailProcessMethod.MANUAL.ToString
              End If
              myDr_EmailScheduleD("EmailProcessDate") = myProcLogStart.Date
              myDr_EmailScheduleD("EmailProcessDateTime") = myProcLogStart
              myDr_EmailScheduleD("EmailSendStartDate") = myProcLogStart
              myDr_EmailScheduleD("EmailSendEndDate") = Now
              myDr_EmailScheduleD("EmailProcessLog") = $"Process failed. {ex.Message}"
              ' Adds one to the stored count, so repeated failures accumulate. A DBNull count
              ' makes Convert throw inside this Catch, and the outer handler then ends the whole
              ' run.
              myDr_EmailScheduleD("EmailRetrySendCount") = Convert.ToInt32(myDr_EmailScheduleD("EmailRetrySendCount")) + 1
              myDr_EmailScheduleD("AcEmailBatchID") = emailScheduler.EmailHeader.FileBatchID

              cmd.Update(myDt_EmailScheduleD)
            End If
          End Using
        End Try

      Next

    Catch ex As Exception
      ' Reached when the connection, the pending query or a failure handler throws. No further
      ' schedules are processed, and the whole sync is marked Failed.
      SyncErrorLog.AppendLine(ex.Message)
      SyncStatus = SyncStatusEnum.Failed
    Finally
      ' The connection is closed and the label reset whether or not an exception occurred.
      myUploadConnection.Close()
      lblProgress.Text = $"-"
    End Try

    Return Result
  End Function

  ''' <summary>
  ''' Runs the generation pass and then the send pass. It calls the base first, opens FmyConnection
  ''' for the selection procedures, and saves one schedule per document.
  ''' DoSendScheduledEInvoiceEmail runs after that, whether generation succeeded or failed.
  ''' </summary>
  Protected Overrides Async Sub DoSyncData()
    MyBase.DoSyncData()

    FmyConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

    Try
      ' A failure to open is only logged. The run continues into the Try below.
      FmyConnection.Open()
    Catch ex As Exception
      SyncErrorLog.AppendLine(ex.Message)
    End Try

    ' A millisecond timestamp that serves as the ID for task-log entries from this run.
    Dim ProcessID As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
    Dim LogCount As Integer = 1
    Dim Success As Boolean = False
    Dim ErrorCode As String = String.Empty
    Dim ProcessStart As Date = Now
    Dim ProcessEnd As Date = Now
    Dim Duration As Long
    Dim Parameters As String = String.Empty
    Dim Message As String = String.Empty
    Dim MessageDetail As String = String.Empty
    Dim TransactionDate As String = String.Empty
    Dim TransactionDatetime As String = String.Empty
    Dim TransactionCount As Integer = 0
    Dim TransactionPosition As Integer = 0

    ' The bar is reset here and re-scaled for each task's document list.
    pbarMaster.Properties.Maximum = 0
    pbarMaster.Position = 0

    Dim myDBApiClient As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, myDBConnection)

    Try
      ' Selects the active email tasks for this task, document type and company, limited by the
      ' last sync date from the base.
      Dim myCmd_EInvoiceDocument As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTask @AcEInvoiceTaskMID#s, @DocumentType#s, @AcCompanyID#s, @LastSyncDate#t")
      myCmd_EInvoiceDocument.SetParameter("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString, True)
      myCmd_EInvoiceDocument.SetParameter("DocumentType", FDocumentType, True)
      myCmd_EInvoiceDocument.SetParameter("AcCompanyID", Me.AcCompanyID, True)
      myCmd_EInvoiceDocument.SetParameter("LastSyncDate", Me.GetLastSyncDateByType)
      Dim myDT_EInvoiceDocument As DataTable = myCmd_EInvoiceDocument.ExecuteDataTable(FmyConnection)

      TransactionCount = myDT_EInvoiceDocument.Rows.Count
      Dim EINVRecordCountCurr As Integer = 0
      Dim EINVRecordCountTotal As Integer = TransactionCount

      ' Each task row supplies the email settings, recipients (other than TO), report title and
      ' message texts shared by all its documents.
      For Each myDR As DataRow In myDT_EInvoiceDocument.Rows
        EINVRecordCountCurr = EINVRecordCountCurr + 1

        Dim myAcEInvoiceEmailMID As String = myDR("AcEInvoiceEmailMID").ToString

        Dim myAcEInvoiceTaskMID As String = myDR("AcEInvoiceTaskMID").ToString
        Dim myAcEInvoiceProjectMID As String = Me.AcEInvoiceProjectMID
        Dim myAcCompanyEmailSettingID As String = myDR("AcCompanyEmailSettingID").ToString
        Dim myAcCompanyEmailMessageID As String = myDR("AcCompanyEmailMessageID").ToString
        ' Starts blank and is set for each document from the buyer's registered e-invoice email.
        Dim myEmail_TO As String = String.Empty
        Dim myEmail_CC As String = myDR("Email_CC").ToString
        Dim myEmail_BCC As String = myDR("Email_BCC").ToString
        Dim myAcObjectID As String = myDR("AcObjectID").ToString
        Dim myAcReportFormatID As String = myDR("AcReportFormatID").ToString
        Dim myReportTitle As String = myDR("ReportTitle").ToString

        ' Today has no time part, so the detail's ScheduleDate and ScheduleDateTime are midnight
        ' of the run day. That is earlier than the Now the send pass passes in.
        Dim myScheduleDateFrom As Date = Today
        Dim myScheduleDateTo As Date = Today

        Dim myAcUserID As String = myDR("AcUserID").ToString
        Dim myProcessBy As String = Me.FProcessBy
        Dim myProcessDate As Date = Now
        Dim myEmailSubject As String = myDR("EmailSubject").ToString
        Dim myEmailMessageBodyMode As String = myDR("EmailMessageBodyMode").ToString
        Dim myEmailMessageBodyPlainText As String = myDR("EmailMessageBodyPlainText").ToString
        Dim myEmailMessageBodyHTML As String = myDR("EmailMessageBodyHTML").ToString

        lblProgress.Text = $"Process activate tasks:  {myAcEInvoiceTaskMID}...[{EINVRecordCountCurr.ToString}/{EINVRecordCountTotal.ToString}]"
        DoAddLog(lblProgress.Text)
        ' Lists the documents that belong to this email task, using the same scope and last sync
        ' date.
        Dim myCmd_EmailBatchDocument As New SymeTra("EXEC pfSmartEInvoiceEmail_SelectTaskDocument @AcEInvoiceTaskMID#s, @DocumentType#s, @AcEInvoiceEmailMID#s, @AcCompanyID#s, @LastSyncDate#t")
        myCmd_EmailBatchDocument.SetParameter("AcEInvoiceTaskMID", Me.AcEInvoiceTaskMID.ToString, True)
        myCmd_EmailBatchDocument.SetParameter("DocumentType", FDocumentType, True)
        myCmd_EmailBatchDocument.SetParameter("AcEInvoiceEmailMID", myAcEInvoiceEmailMID, True)
        myCmd_EmailBatchDocument.SetParameter("AcCompanyID", Me.AcCompanyID, True)
        myCmd_EmailBatchDocument.SetParameter("LastSyncDate", Me.GetLastSyncDateByType)
        Dim myDT_EmailBatchDocument As DataTable = myCmd_EmailBatchDocument.ExecuteDataTable(FmyConnection)

        Dim EINVRecordCountCurr_Detail As Integer = 0
        Dim EINVRecordCountTotal_Detail As Integer = myDT_EmailBatchDocument.Rows.Count

        pbarMaster.Properties.Maximum = EINVRecordCountTotal_Detail
        pbarMaster.Position = 0
        Application.DoEvents()

        For Each myDR_Detail As DataRow In myDT_EmailBatchDocument.Rows
          EINVRecordCountCurr_Detail = EINVRecordCountCurr_Detail + 1

          Dim myDocumentSource As String = myDR_Detail("DocumentSource").ToString
          Dim myDocumentType As String = myDR_Detail("DocumentType").ToString
          Dim myDocumentNumber As String = myDR_Detail("DocumentNumber").ToString
          Dim myAcLocationID As String = myDR_Detail("AcLocationID").ToString
          ' Convert.ToDateTime throws on a DBNull date. The outer Catch then ends the remaining
          ' tasks and documents.
          Dim myDocumentDate As Date = Convert.ToDateTime(myDR_Detail("DocumentDate"))
          Dim myDocumentCardID As String = myDR_Detail("DocumentCardID").ToString
          Dim myReferenceNumber As String = myDR_Detail("ReferenceNumber").ToString
          myEmail_TO = myDR_Detail("EInvoiceRegEmail_Buyer").ToString

          lblProgress.Text = String.Format("  Generate scheduled email for Document: {0}...[{1}/{2}]", myDocumentNumber, EINVRecordCountCurr_Detail.ToString, EINVRecordCountTotal_Detail.ToString)
          DoAddLog(lblProgress.Text)

          pbarMaster.Position += 1
          Application.DoEvents()

          Dim __AcEInvoiceEmailScheduleM As New ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleM
          Dim __AcEInvoiceEmailScheduleD As New List(Of ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD)
          Dim __AcEInvoiceEmailScheduleD2 As New ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleD
          ' determine file name and file path
          Dim __FilePath As String = $"{Application.StartupPath}\Email\Schedule\EInvoice\{FReportObjectID}"
          Dim myFileExt As String = ".pdf"
          Dim myFileName As String = String.Empty


          ' The file name comes from the task's report title, so every document in one task gets
          ' the same attachment name.
          myFileName = SmartLib.DoFileNameAutoCorrection(myReportTitle)
          Dim myFullFilePath As String = String.Format("{0}\{1}{2}", __FilePath, myFileName, myFileExt)

          If Not IO.Directory.Exists(__FilePath) Then
            IO.Directory.CreateDirectory(__FilePath)
          End If

          ' Each document gets a new master with a fresh GUID, marked active and stamped with the
          ' process name and time.
          With __AcEInvoiceEmailScheduleM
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
            .IsActive = "Y"
            .AcCompanyID = Me.AcCompanyID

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


          ' Exactly one detail per master, with ItemNo 1. All three report dates equal the
          ' document date, so the report covers that one day.
          With __AcEInvoiceEmailScheduleD2
            .AcEInvoiceEmailScheduleDID = Guid.NewGuid.ToString
            .AcEInvoiceEmailScheduleMID = __AcEInvoiceEmailScheduleM.AcEInvoiceEmailScheduleMID
            .ItemNo = 1
            .ItemDisplaySeq = 1
            .AcCompanyID = __AcEInvoiceEmailScheduleM.AcCompanyID
            .ScheduleDate = __AcEInvoiceEmailScheduleM.ScheduleDateFrom
            .ScheduleDateTime = __AcEInvoiceEmailScheduleM.ScheduleDateFrom
            .Report_AsAtDate = myDocumentDate
            .Report_DateFrom = myDocumentDate
            .Report_DateTo = myDocumentDate
            .FileAttachment = Nothing
            .FileNameAttachment = $"{myFileName}{myFileExt}"
            .FileIsPasswordProtected = "N"
            .FilePassword = String.Empty
            .EmailSubject = myEmailSubject
            .EmailMessageBodyMode = myEmailMessageBodyMode
            .EmailMessageBodyPlainText = myEmailMessageBodyPlainText
            .EmailMessageBodyHTML = myEmailMessageBodyHTML
            ' New details start as SCHEDULED, with empty processing fields, zero retries and
            ' EnableEmailSendWithEmptyData "N".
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
            .CreateBy = __AcEInvoiceEmailScheduleM.CreateBy
            .CreateDate = __AcEInvoiceEmailScheduleM.CreateDate
            .EditBy = __AcEInvoiceEmailScheduleM.EditBy
            .EditDate = __AcEInvoiceEmailScheduleM.EditDate
            .Stamp = __AcEInvoiceEmailScheduleM.Stamp
            .EnableEmailSendWithEmptyData = "N"
          End With
          __AcEInvoiceEmailScheduleD.Add(__AcEInvoiceEmailScheduleD2)

          ' Generate data source for ReportParams and MasterData
          Dim __AcEInvoiceEmailScheduleDReportQuery As New List(Of ValbeRo.EldeNix.DynaMod.Models.EInvoiceEmailSchedule.AcEInvoiceEmailScheduleDReportQuery)
          ' Fills the list with the ReportParams row followed by one row per data source, all tied
          ' to this master and ItemNo 1.
          DoGenerate_AcEInvoiceEmailScheduleDReportQuery(__AcEInvoiceEmailScheduleDReportQuery, __AcEInvoiceEmailScheduleD2, __AcEInvoiceEmailScheduleM)

          Dim myError As String = String.Empty
          ' A failed save throws and ends all remaining documents and tasks. Rows saved for
          ' earlier documents stay in the database.
          If Not DoSaveToDatabase(__AcEInvoiceEmailScheduleM, __AcEInvoiceEmailScheduleD, __AcEInvoiceEmailScheduleDReportQuery, myError) Then
            Throw New Exception("Failed to save to database. " & myError)
          End If

          lblProgress.Text = String.Format("    Generated scheduled email for Document saved to database.")
          DoAddLog(lblProgress.Text)
        Next

      Next
      ' The progress display is reset only after every task and document has been processed.
      pbarMaster.Properties.Maximum = 0
      pbarMaster.Position = 0
      lblProgress.Text = $"Process completed."
      Application.DoEvents()

      ' Set only when no exception occurred. The later send pass can still set SyncStatus to
      ' Failed.
      SyncStatus = SyncStatusEnum.Success
    Catch ex As Exception
      ' The failure path writes one task-log entry, with Success False and the exception message
      ' as the error code.
      Success = False
      ErrorCode = ex.Message
      lblProgress.Text = $"Process completed with errors."
      SyncErrorLog.AppendLine(ex.Message)
      SyncStatus = SyncStatusEnum.Failed

      Application.DoEvents()

      ProcessEnd = Now
      ' The duration is recorded in milliseconds. A run that fails 2.5 seconds after ProcessStart
      ' logs 2500.
      Dim myTimeSpent As TimeSpan = ProcessEnd - ProcessStart
      AddToTaskLog(ProcessID, LogCount, Success, ErrorCode, Message, MessageDetail, TransactionDate, TransactionDatetime, TransactionPosition, String.Empty, Parameters, ProcessStart, ProcessEnd, Convert.ToInt64(myTimeSpent.TotalMilliseconds))
    Finally

    End Try

    Try
      ' Errors on close are ignored, so they never stop the send pass.
      Me.FmyConnection.Close()
    Catch ex As Exception

    End Try

    ' Runs after generation whether it succeeded or failed. Schedules saved before an error are
    ' still sent in this same run.
    DoSendScheduledEInvoiceEmail()

  End Sub

End Class

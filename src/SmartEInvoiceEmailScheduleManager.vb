' Turns one scheduled e-invoice email record into a rendered PDF report and sends it by email. The
' DataRow constructor copies the schedule row into a SmartEInvoiceEmailScheduleHeader, creates an
' empty DataSet and a Stimulsoft report, and loads the company email setting. Callers then add
' data source rows, register DataTables into that DataSet, and call DoReport_Build, which needs a
' registered "ReportParams" table with at least one row. DoReport_Build renders the compressed
' layout held on the header, writes the PDF to disk and records its path and bytes on the header.
' DoReport_SendEmail picks one of three senders from the setting's AuthMethod; each merges
' placeholders into subject and body, attaches the PDF when the file exists, sends only when
' allowed, and writes the merged text back to the header.
Imports System.IO
Imports Atp.FileSystem
Imports DevExpress.RichEdit.UI
Imports DevExpress.RichEdit.Ribbon
Imports DevExpress.Utils
Imports MailBee.Mime
Imports MailBee.SmtpMail
Imports Newtonsoft.Json
Imports System.Web
Imports Microsoft.VisualBasic.FileIO.FileSystem

Public Class SmartEInvoiceEmailScheduleManager

    ''' <summary>
    ''' Shared state for the whole class: schedule fields, SMTP settings and message templates come
    ''' in through a constructor, DoReport_Build adds the batch id and attachment path and bytes,
    ''' and each sender overwrites subject and bodies with their merged text.
    ''' </summary>
    Private FEmailHeader As SmartEInvoiceEmailScheduleHeader
    ''' <summary>
    ''' Filled by DoAddEmailReportDataSources; DoAddReportData_ReportParams scans it for entries
    ''' whose DataSourceName is exactly "ReportParams".
    ''' </summary>
    Private FEmailReportDataSources As List(Of SmartEInvoiceEmailScheduleReportDataSource)
    ''' <summary>
    ''' Created by DoStiReport_Init in the DataRow constructor; DoReport_Build registers dsReport
    ''' with it, loads the layout, renders and exports it.
    ''' </summary>
    Private FRptMaster As Stimulsoft.Report.StiReport
    ''' <summary>
    ''' Holds every table the report can bind to; DoRegisterData keeps at most one table per name by
    ''' removing an existing same-named table before adding.
    ''' </summary>
    Private FdsReport As DataSet
    Private FdtReportParams As DataTable

    Public Property EmailHeader() As SmartEInvoiceEmailScheduleHeader
        Set(ByVal Value As SmartEInvoiceEmailScheduleHeader)
            FEmailHeader = Value
        End Set
        Get
            Return FEmailHeader
        End Get
    End Property
    Public Property EmailReportDataSource() As List(Of SmartEInvoiceEmailScheduleReportDataSource)
        Set(ByVal Value As List(Of SmartEInvoiceEmailScheduleReportDataSource))
            FEmailReportDataSources = Value
        End Set
        Get
            Return FEmailReportDataSources
        End Get
    End Property
    Public Property RptMaster() As Stimulsoft.Report.StiReport
        Set(ByVal Value As Stimulsoft.Report.StiReport)
            FRptMaster = Value
        End Set
        Get
            Return FRptMaster
        End Get
    End Property
    Public Property dsReport() As DataSet
        Set(ByVal Value As DataSet)
            FdsReport = Value
        End Set
        Get
            Return FdsReport
        End Get
    End Property
    ''' <summary>
    ''' Kept only to be handed on: to AcCompanyEmailSetting in the DataRow constructor and to the
    ''' SmartEmailManager send calls. This class never opens or closes it.
    ''' </summary>
    Dim _dbConnection As SqlClient.SqlConnection

    ''' <summary>
    ''' Together with IsCustomScriptEnableConsoEmail and strEInvoiceDateConcat this decides what
    ''' DoReportMailMergeData puts in place of {EInvoiceDate}.
    ''' </summary>
    Public Property IsCustomScript As Boolean = False

    ''' <summary>
    ''' Only read when IsCustomScript is True; then {EInvoiceDate} is filled from
    ''' strEInvoiceDateConcat instead of the header's EInvoiceDate.
    ''' </summary>
    Public Property IsCustomScriptEnableConsoEmail As Boolean = False
    ''' <summary>
    ''' When Nothing in that consolidated case, {EInvoiceDate} is left in the text unreplaced.
    ''' </summary>
    Public Property strEInvoiceDateConcat As String = Nothing

    'Constructor
    Sub New(paramHeaderRow As DataRow, paramDbConnection As SqlClient.SqlConnection)
        ' Text columns go through ToString, so a DBNull becomes an empty string, but the date and
        ' number columns use Convert, which throws on DBNull; every column named here must exist
        ' in the row or Item throws.
        _dbConnection = paramDbConnection
        ' Every DoAddReportData* call registers its table into this DataSet, and DoReport_Build
        ' hands the whole set to the report.
        Me.dsReport = New DataSet("DSReport")
        ' The report object must exist before DoReport_Build calls RegData on it.
        Call DoStiReport_Init()
        ' A fresh header and an empty data source list, so nothing carries over from another
        ' schedule row.
        Me.FEmailHeader = New SmartEInvoiceEmailScheduleHeader
        Me.FEmailReportDataSources = New List(Of SmartEInvoiceEmailScheduleReportDataSource)
        With Me.FEmailHeader
            .AcCompanyID = paramHeaderRow.Item("AcCompanyID").ToString
            .AcEInvoiceEmailScheduleMID = paramHeaderRow.Item("AcEInvoiceEmailScheduleMID").ToString
            .AcEInvoiceEmailMID = paramHeaderRow.Item("AcEInvoiceEmailMID").ToString
            .AcEInvoiceTaskMID = paramHeaderRow.Item("AcEInvoiceTaskMID").ToString
            .AcEInvoiceProjectMID = paramHeaderRow.Item("AcEInvoiceProjectMID").ToString
            .AcLocationID = paramHeaderRow.Item("AcLocationID").ToString
            .DocumentSource = paramHeaderRow.Item("DocumentSource").ToString
            .DocumentType = paramHeaderRow.Item("DocumentType").ToString
            .DocumentDate = Convert.ToDateTime(paramHeaderRow.Item("DocumentDate"))
            .DocumentCardID = paramHeaderRow.Item("DocumentCardID").ToString
            .DocumentCardName = paramHeaderRow.Item("DocumentCardName").ToString
            .DocumentNumber = paramHeaderRow.Item("DocumentNumber").ToString
            .ReferenceNumber = paramHeaderRow.Item("ReferenceNumber").ToString
            .AcCompanyEmailSettingID = paramHeaderRow.Item("AcCompanyEmailSettingID").ToString
            .AcCompanyEmailMessageID = paramHeaderRow.Item("AcCompanyEmailMessageID").ToString
            .Email_TO = paramHeaderRow.Item("Email_TO").ToString
            .AcObjectID = paramHeaderRow.Item("AcObjectID").ToString
            .AcReportFormatID = paramHeaderRow.Item("AcReportFormatID").ToString
            .AcUserID = paramHeaderRow.Item("AcUserID").ToString
            .AcUserName = paramHeaderRow.Item("AcUserName").ToString
            .CompanyEmailAddress = paramHeaderRow.Item("CompanyEmailAddress").ToString
            .CompanyEmailName = paramHeaderRow.Item("CompanyEmailName").ToString
            .OutgoingMailServerSMTP = paramHeaderRow.Item("OutgoingMailServerSMTP").ToString
            .OutgoingMailServerPort = Convert.ToInt32(paramHeaderRow.Item("OutgoingMailServerPort"))
            .MailServerTimeout = Convert.ToInt32(paramHeaderRow.Item("MailServerTimeout"))
            .IsEnableAuthentication = paramHeaderRow.Item("IsEnableAuthentication").ToString
            .LoginUserName = paramHeaderRow.Item("LoginUserName").ToString
            .LoginPassword = paramHeaderRow.Item("LoginPassword").ToString
            .IsEnableSSL = paramHeaderRow.Item("IsEnableSSL").ToString
            .EmailSubject = paramHeaderRow.Item("EmailSubject").ToString
            .EmailMessageBodyMode = paramHeaderRow.Item("EmailMessageBodyMode").ToString
            .EmailMessageBodyPlainText = paramHeaderRow.Item("EmailMessageBodyPlainText").ToString
            .EmailMessageBodyHTML = paramHeaderRow.Item("EmailMessageBodyHTML").ToString
            .Email_CC = paramHeaderRow.Item("Email_CC").ToString
            .Email_BCC = paramHeaderRow.Item("Email_BCC").ToString
            .ItemNo = Convert.ToInt32(paramHeaderRow.Item("ItemNo"))
            .ItemDisplaySeq = Convert.ToDecimal(paramHeaderRow.Item("ItemDisplaySeq"))
            .ScheduleDate = Convert.ToDateTime(paramHeaderRow.Item("ScheduleDate"))
            .ScheduleDateTime = Convert.ToDateTime(paramHeaderRow.Item("ScheduleDateTime"))
            .Report_AsAtDate = Convert.ToDateTime(paramHeaderRow.Item("Report_AsAtDate"))
            .Report_DateFrom = Convert.ToDateTime(paramHeaderRow.Item("Report_DateFrom"))
            .Report_DateTo = Convert.ToDateTime(paramHeaderRow.Item("Report_DateTo"))
            .ReportTitle = paramHeaderRow.Item("ReportTitle").ToString
            ' Assigned as the raw column value without conversion; DoReport_Build later
            ' decompresses and deserializes it into the report layout.
            .ReportFormat = paramHeaderRow.Item("ReportFormat")
            .EInvoiceDate = Convert.ToDateTime(paramHeaderRow.Item("EInvoiceDate"))
            ' Built last because it reads AcCompanyEmailSettingID and AcCompanyID set just above.
            ' Its AuthMethod chooses the sender in DoReport_SendEmail, and its OAuth and service
            ' clients are used by the OAuth2 and ServiceApi senders.
            .MyCompanyEmailSetting = New AcCompanyEmailSetting(.AcCompanyEmailSettingID, .AcCompanyID, _dbConnection)
        End With
    End Sub

    ''' <summary>
    ''' Takes a ready header and leaves dsReport, RptMaster and the data source list as Nothing, so
    ''' an instance made this way fits sending from the header alone; adding data sources or
    ''' building a report needs the DataRow constructor.
    ''' </summary>
    Sub New(paramEInvoiceEmailScheduleH As SmartEInvoiceEmailScheduleHeader, paramDbConnection As SqlClient.SqlConnection)
        _dbConnection = paramDbConnection
        Me.FEmailHeader = paramEInvoiceEmailScheduleH
    End Sub

    Enum SystemEmailProcessMethod
        MANUAL = 1 'Fill in subject and Body
        AUTO = 2
    End Enum

    Enum SystemEmailProcessStatus
        [NEW] = 1
        DRAFT = 2
        SCHEDULED = 3
        READY = 4 'TO SEND EMAIL
        PENDING = 5
        SUCCESS = 6
        FAILED = 7
        ABORT = 8
    End Enum

    ''' <summary>
    ''' The senders compare the header's EmailMessageBodyMode text with the member names "PLAIN" and
    ''' "HTML"; any other text is sent as plain text.
    ''' </summary>
    Enum SystemEmailMessageBodyMode
        PLAIN = 1 'PLAIN TEXT
        HTML = 2 'HTML TEXT
    End Enum

    ''' <summary>
    ''' Gives the report a fixed alias and name of "Report" and VB as its script language before any
    ''' layout is loaded into it.
    ''' </summary>
    Private Sub DoStiReport_Init()
        Me.FRptMaster = New Stimulsoft.Report.StiReport
        With FRptMaster
            .EngineVersion = Stimulsoft.Report.Engine.StiEngineVersion.EngineV2
            .ScriptLanguage = Stimulsoft.Report.StiReportLanguageType.VB
            .ReportAlias = "Report"
            .ReportName = "Report"
        End With
    End Sub

    ''' <summary>
    ''' Appends one SmartEInvoiceEmailScheduleReportDataSource per row and keeps entries already in
    ''' the list, so passing the same table twice gives duplicates. Any failure is rethrown as a
    ''' plain Exception carrying only the message.
    ''' </summary>
    Public Sub DoAddEmailReportDataSources(paramEmailReportDataSources As DataTable)
        Try

            For Each drDS As DataRow In paramEmailReportDataSources.Rows
                Dim oEmailReportDataSource As New SmartEInvoiceEmailScheduleReportDataSource
                With oEmailReportDataSource
                    .AcEInvoiceEmailScheduleDReportQueryID = drDS.Item("AcEInvoiceEmailScheduleDReportQueryID").ToString
                    .AcEInvoiceEmailScheduleMID = drDS.Item("AcEInvoiceEmailScheduleMID").ToString
                    .ItemNo = Convert.ToInt32(drDS.Item("ItemNo"))
                    ' Convert.ToInt32 rounds a fractional value to the nearest even integer, so a
                    ' sequence of 2.5 is stored as 2, while the header keeps its own
                    ' ItemDisplaySeq as a Decimal.
                    .ItemDisplaySeq = Convert.ToInt32(drDS.Item("ItemDisplaySeq"))

                    .Report_AsAtDate = Convert.ToDateTime(drDS.Item("Report_AsAtDate"))
                    .Report_DateFrom = Convert.ToDateTime(drDS.Item("Report_DateFrom"))
                    .Report_DateTo = Convert.ToDateTime(drDS.Item("Report_DateTo"))
                    .DataSourceName = drDS.Item("DataSourceName").ToString
                    .DataSourceQuery = drDS.Item("DataSourceQuery").ToString
                    .DataSourceQueryPartialBinded = drDS.Item("DataSourceQueryPartialBinded").ToString
                    .DataSourceQueryRaw = drDS.Item("DataSourceQueryRaw").ToString
                    ' DataSourceObject stays unset for DBNull rows; DoAddReportData_ReportParams
                    ' decompresses this value, so a "ReportParams" row needs it filled.
                    If Not drDS.Item("DataSourceObject") Is DBNull.Value Then
                        .DataSourceObject = drDS.Item("DataSourceObject")
                    End If
                    .AcCompanyID = drDS.Item("AcCompanyID").ToString
                End With
                Me.FEmailReportDataSources.Add(oEmailReportDataSource)
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Thin wrapper: the table is renamed to paramDataSourceName and replaces any table of that
    ''' name in dsReport.
    ''' </summary>
    Public Sub DoAddReportData_CompanyProfile(paramCompany As DataTable, paramDataSourceName As String)
        DoRegisterData(paramCompany, paramDataSourceName)
    End Sub

    ''' <summary>
    ''' Same behaviour as DoAddReportData_CompanyProfile; only the caller's intent differs.
    ''' </summary>
    Public Sub DoAddReportData_UserProfile(paramUser As DataTable, paramDataSourceName As String)
        DoRegisterData(paramUser, paramDataSourceName)
    End Sub

    ''' <summary>
    ''' For each data source named "ReportParams", decompresses and deserializes its stored DataSet
    ''' and registers that DataSet's "ReportParams" table. A copy is registered because a DataTable
    ''' that already belongs to one DataSet cannot be added to another. With several such entries,
    ''' each replaces the previous one, so the last wins.
    ''' </summary>
    Public Sub DoAddReportData_ReportParams()
        Try

            For Each iDataSource As SmartEInvoiceEmailScheduleReportDataSource In FEmailReportDataSources
                If iDataSource.DataSourceName.Equals("ReportParams") Then
                    Dim oSerializeReportDataset As New SerializeReportDataset
                    oSerializeReportDataset = GenericXmlSerializer.DeserializeObject(Of SerializeReportDataset)(SmartLib.Decompress(iDataSource.DataSourceObject))
                    ' Tables(name) returns Nothing when absent, so a stored DataSet without
                    ' "ReportParams" is skipped silently, and DoReport_Build later fails when it
                    ' reads that table.
                    If Not oSerializeReportDataset.DsReport.Tables("ReportParams") Is Nothing Then
                        DoRegisterData(oSerializeReportDataset.DsReport.Tables("ReportParams").Copy, "ReportParams")
                    End If
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Generic form of the two profile wrappers above; any table under any name goes through
    ''' DoRegisterData.
    ''' </summary>
    Public Sub DoAddReportData(paramUser As DataTable, paramDataSourceName As String)
        DoRegisterData(paramUser, paramDataSourceName)
    End Sub

    ''' <summary>
    ''' Renames dt in place, so the caller's table object changes name too. "ReportMasterData" is
    ''' removed on every call, so it survives only when it is the last table registered before
    ''' DoReport_Build: registering "Company" after "ReportMasterData" drops the master table. All
    ''' relations are cleared on each call.
    ''' </summary>
    Private Sub DoRegisterData(dt As DataTable, sDataTableName As String)
        Try
            dt.TableName = sDataTableName
            If Not Me.dsReport.Tables("ReportMasterData") Is Nothing Then
                Me.dsReport.Tables.Remove("ReportMasterData")
            End If
            Me.dsReport.Relations.Clear()
            ' Before removing a same-named table, constraints on all tables are cleared, since a
            ' table still referenced by a foreign key constraint cannot be removed from its
            ' DataSet.
            If Not Me.dsReport.Tables(sDataTableName) Is Nothing Then
                For Each dtReport As DataTable In Me.dsReport.Tables
                    Me.dsReport.Tables(dtReport.TableName).Constraints.Clear()
                Next
                Me.dsReport.Tables.Remove(sDataTableName)
            End If


            ' Throws if dt already belongs to another DataSet, which is why
            ' DoAddReportData_ReportParams passes a copy.
            Me.dsReport.Tables.Add(dt)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Both parameters are optional overrides: without them the PDF goes to a new batch folder
    ''' under the application's startup path with a generated name. Needs a "ReportParams" table
    ''' with at least one row in dsReport and a compressed layout in the header's ReportFormat.
    ''' </summary>
    Public Sub DoReport_Build(Optional paramSpecificFilePath As String = Nothing,
                              Optional paramSpecificFileName As String = Nothing)
        Try
            ' The DataSet is registered before the layout is loaded and rendered, so the report's
            ' data sources can bind to the tables registered earlier.
            Me.RptMaster.RegData(Me.dsReport, False)
            Dim myReportDefinition As New SerializeStiReportFormat
            ' The layout is stored compressed and XML-serialized; after decompressing and
            ' deserializing, its ReportFormat property holds the layout that Load reads.
            myReportDefinition = GenericXmlSerializer.DeserializeObject(Of SerializeStiReportFormat)(SmartLib.Decompress(Me.FEmailHeader.ReportFormat))
            Me.RptMaster.Load(myReportDefinition.ReportFormat)
            Me.RptMaster.Render(False)

            'PDF
            Dim oPdfExportSetting As New Stimulsoft.Report.Export.StiPdfExportSettings
            ' "hh" is the 12-hour clock with no AM/PM marker, so runs twelve hours apart give the
            ' same time text; the six GUID characters still keep batch ids apart.
            Dim strUniqueID As String = String.Format("{0}_{1}",
                                                      Now.ToString("yyyyMMdd_hhmmss"),
                                                      Guid.NewGuid.ToString.Substring(0, 6))

            ' The batch id is stored on the header even when paramSpecificFilePath later replaces
            ' the folder that uses it.
            Me.EmailHeader.FileBatchID = strUniqueID

            ' Default folder: startup path, then Email\Schedule\EInvoice, then the AcObjectID,
            ' then the batch id, so each build gets its own folder.
            Dim strFilePath As String = String.Format("{0}\Email\Schedule\EInvoice\{1}\{2}", Application.StartupPath, Me.EmailHeader.AcObjectID, Me.EmailHeader.FileBatchID)
            Dim strFileExt As String = ".pdf"
            Dim strFileName As String = String.Empty
            Dim strReportTitle As String = Me.EmailHeader.ReportTitle
            Dim strReportFormatID As String = Me.EmailHeader.AcReportFormatID
            ' Rows(0) throws when the table has no rows, and Tables("ReportParams") is Nothing if
            ' it was never registered, so this line fails in both cases.
            Dim drp As DataRow = Me.dsReport.Tables("ReportParams").Rows(0)

            Dim dtReport_DateFrom As DateTime = Nothing
            ' IndexOf gives -1 for a missing column; the date then stays at the DateTime default
            ' because Nothing assigned to a DateTime gives its zero value.
            If Not drp.Table.Columns.IndexOf("DateFrom") < 0 Then
                dtReport_DateFrom = Convert.ToDateTime(drp.Item("DateFrom"))
            End If
            Dim dtReport_DateTo As DateTime = Nothing
            If Not drp.Table.Columns.IndexOf("DateTo") < 0 Then
                dtReport_DateTo = Convert.ToDateTime(drp.Item("DateTo"))
            End If
            Dim dtReport_AsAtDate As DateTime = Nothing
            If Not drp.Table.Columns.IndexOf("AsAtDate") < 0 Then
                dtReport_AsAtDate = Convert.ToDateTime(drp.Item("AsAtDate"))
            End If
            ' Generated name is title, 24-hour timestamp and document number joined by
            ' underscores, then cleaned: title "Sales/Invoice" and number "INV-7" give
            ' "Sales_Invoice_<14 digits>_INV_7".
            If String.IsNullOrEmpty(paramSpecificFileName) Then
                strFileName = String.Format("{0}_{1}_{2}",
                                            strReportTitle,
                                            Now.ToString("yyyyMMddHHmmss"),
                                            Me.EmailHeader.DocumentNumber)

                strFileName = DoFileNameAutoCorrection(strFileName)
            Else
                ' A caller-given name loses both its folder and its extension, and is not cleaned:
                ' "C:\Out\Inv.001.pdf" becomes "Inv.001", and ".pdf" is added below.
                strFileName = Path.GetFileNameWithoutExtension(paramSpecificFileName)
            End If

            If Not String.IsNullOrEmpty(paramSpecificFilePath) Then
                strFilePath = paramSpecificFilePath
            End If

            ' Folder, name and ".pdf" are joined with a backslash, so paramSpecificFilePath should
            ' not end with one.
            Dim strFullFileNamePath As String = String.Format("{0}\{1}{2}", strFilePath, strFileName, strFileExt)

            ' CreateDirectory also creates any missing parent folders along the path.
            If Not System.IO.Directory.Exists(strFilePath) Then
                System.IO.Directory.CreateDirectory(strFilePath)
            End If

            Me.RptMaster.ExportDocument(Stimulsoft.Report.StiExportFormat.Pdf, strFullFileNamePath, oPdfExportSetting)

            ' Senders attach the file by this full path, and only when the file still exists when
            ' they run.
            Me.EmailHeader.FileNameAttachment = System.IO.Path.GetFileName(strFullFileNamePath)
            Me.EmailHeader.FileNameAttachment_FullName = strFullFileNamePath

            ' The whole PDF is read back into the header's FileAttachment so the bytes are kept
            ' alongside the file path.
            Using fs As New FileStream(strFullFileNamePath, FileMode.Open, FileAccess.Read)
                Dim paramFileBytes(CInt(fs.Length) - 1) As Byte
                fs.Read(paramFileBytes, 0, CInt(fs.Length))
                fs.Close()
                Me.EmailHeader.FileAttachment = paramFileBytes
            End Using
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for sending after DoReport_Build. The consolidated-email path only replaces the
    ''' attachment when the flag is True and the path is non-empty. AuthMethod is matched
    ''' case-sensitively against "Basic", "OAuth2" and "ServiceApi"; any other value uses the Basic
    ''' sender.
    ''' </summary>
    Public Sub DoReport_SendEmail(
                                    paramEnableEmailSendWithEmptyData As Boolean,
                                      paramIsRptMaster_MasterData_RecordExists As Boolean,
                                  Optional paramIsCustomizeConsolidateEmail As Boolean = False,
                                  Optional paramAttachmentFilePath As String = Nothing)

        If paramIsCustomizeConsolidateEmail Then
            If Not String.IsNullOrEmpty(paramAttachmentFilePath) Then
                Me.EmailHeader.FileNameAttachment_FullName = paramAttachmentFilePath
            End If
        End If

        If EmailHeader.MyCompanyEmailSetting.AuthMethod.Equals("Basic") Then
            DoReport_SendEmail_Using_BasicAuth(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists)
        ElseIf EmailHeader.MyCompanyEmailSetting.AuthMethod.Equals("OAuth2") Then
            ' The OAuth2 and ServiceApi senders wait for the send to finish, so a failed send
            ' throws to the caller, and the header fields they update are set before they return.
            DoReport_SendEmail_Using_OAuth2(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists)
        ElseIf EmailHeader.MyCompanyEmailSetting.AuthMethod.Equals("ServiceApi") Then
            DoReport_SendEmail_Using_ServiceApi(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists)
        Else
            DoReport_SendEmail_Using_BasicAuth(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists)
        End If

    End Sub

    Private Sub DoReport_SendEmail_Using_BasicAuth(paramEnableEmailSendWithEmptyData As Boolean,
                                     paramIsRptMaster_MasterData_RecordExists As Boolean)

        ' Basic sender: builds a MailBee message from the header and sends it directly over SMTP
        ' with username and password.
        Dim myOutgoingMailServerSMTP As String = Me.EmailHeader.OutgoingMailServerSMTP
        Dim myLoginUserName As String = Me.EmailHeader.LoginUserName
        Dim myLoginPassword As String = Me.EmailHeader.LoginPassword_Decrypted
        Dim myOutgoingMailServerPort As Integer = Me.EmailHeader.OutgoingMailServerPort
        Dim myMailServerTimeout As Integer = Me.EmailHeader.MailServerTimeout_Seconds
        Dim myEnableAuthentication As Boolean = Me.EmailHeader.EnableAuthentication
        Dim myEnableSSL As Boolean = Me.EmailHeader.EnableSSL
        Dim oSmtp As New Smtp
        Dim oServer As SmtpServer = Nothing
        ' With authentication the server entry takes the login and the port is set afterwards;
        ' without it the entry is added with host, port and plain SMTP protocol and no login.
        If myEnableAuthentication Then
            oServer = oSmtp.SmtpServers.Add(myOutgoingMailServerSMTP, myLoginUserName, myLoginPassword)
            oServer.Port = myOutgoingMailServerPort
        Else
            oServer = oSmtp.SmtpServers.Add(myOutgoingMailServerSMTP, myOutgoingMailServerPort, SmtpServerProtocol.Smtp)
        End If
        oServer.Timeout = myMailServerTimeout
        If myEnableSSL Then
            ' STARTTLS is required, so a server that does not offer it fails the send instead
            ' of receiving the mail unencrypted.
            oServer.SslMode = MailBee.Security.SslStartupMode.UseStartTls
        End If

        ' The same pause, per-session limit and thread count are set in all three senders.
        oServer.MaxConnectionCount = -1
        oServer.PauseInterval = 1000
        oServer.MaxSendPerSessionCount = 50
        oSmtp.MaxThreadCount = 20

        ' Checked once before the inline-image loop; setting it inside the loop does not stop that
        ' loop, so every embedded image is attached.
        Dim enableAddCompanyEmailSetting As Boolean = False

        ' Only this sender uses the "Name <address>" form; the OAuth2 and ServiceApi senders use
        ' the bare address.
        oSmtp.From.AsString = String.Format("{0} <{1}>",
                                        Me.EmailHeader.CompanyEmailName,
                                        Me.EmailHeader.CompanyEmailAddress)

        ' Merged outside the Try, so an error here reaches the caller without being rewrapped.
        Dim strEmailSubject As String = DoReportMailMergeData(Me.EmailHeader.EmailSubject)
        Dim strEmailMessageBodyMode As String = Me.EmailHeader.EmailMessageBodyMode
        Dim strEmailMessageBodyPlainTextContent As String = DoReportMailMergeData(Me.EmailHeader.EmailMessageBodyPlainText)
        Dim strEmailMessageBodyHTMLContent As String = String.Empty

        Try
            ' The full To list is just Email_TO_Formatted, or empty when that is empty; it is
            ' stored on the header so all later steps use the same list.
            Dim strFullListEmailTo As New System.Text.StringBuilder
            If Me.EmailHeader.Email_TO_Formatted <> String.Empty Then
                strFullListEmailTo.Append(Me.EmailHeader.Email_TO_Formatted)
            End If
            Me.EmailHeader.Email_TO_FullList_Formatted = strFullListEmailTo.ToString()

            oSmtp.Message.To.AsString = Me.EmailHeader.Email_TO_FullList_Formatted
            oSmtp.Message.Cc.AsString = Me.EmailHeader.Email_CC_Formatted
            oSmtp.Message.Bcc.AsString = Me.EmailHeader.Email_BCC_Formatted
            oSmtp.Message.Subject = strEmailSubject
            If strEmailMessageBodyMode = SystemEmailMessageBodyMode.PLAIN.ToString Then
                oSmtp.Message.BodyPlainText = strEmailMessageBodyPlainTextContent
            ElseIf strEmailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then

                ' The MailMessage(from, to) constructor throws when the To text is empty or not a
                ' valid address list, so HTML mode needs at least one recipient.
                Dim myEmailMessage As New System.Net.Mail.MailMessage(Me.EmailHeader.CompanyEmailAddress, Me.EmailHeader.Email_TO_FullList_Formatted)
                myEmailMessage.Subject = strEmailSubject
                ' The stored HTML is loaded into a rich edit control and exported, which turns
                ' embedded images into content-id attachments; the merge runs on the exported
                ' HTML, so placeholders must still be contiguous text after export to match.
                Dim oRichEdit As New SmartAccDocumentNote
                oRichEdit.txtDocumentNote.HtmlText = Me.EmailHeader.EmailMessageBodyHTML
                Dim oRichEditExporter As New SmartRichEditMailMessageExporter(oRichEdit.txtDocumentNote, myEmailMessage)
                oRichEditExporter.Export()
                strEmailMessageBodyHTMLContent = DoReportMailMergeData(oRichEditExporter.HtmlBody)
                oSmtp.Message.BodyHtmlText = strEmailMessageBodyHTMLContent

                If enableAddCompanyEmailSetting = False Then
                    For Each oEmbeddedAttachments As SmartAttachementInfo In oRichEditExporter.EmbeddedAttachments
                        Dim paramHeaderCollection As New MailBee.Mime.HeaderCollection
                        paramHeaderCollection.Add(oEmbeddedAttachments.MimeType, oEmbeddedAttachments.MimeType, True)
                        Dim oOption As New NewAttachmentOptions
                        ' Each image is added with its content id as both file name and content
                        ' id, so the cid references in the exported HTML resolve to these parts.
                        oSmtp.Message.Attachments.Add(oEmbeddedAttachments.Stream, oEmbeddedAttachments.ContentId, oEmbeddedAttachments.ContentId, oEmbeddedAttachments.MimeType, paramHeaderCollection, oOption)
                        enableAddCompanyEmailSetting = True
                    Next
                End If
            Else
                oSmtp.Message.BodyPlainText = strEmailMessageBodyPlainTextContent
            End If
            ' A missing PDF is not an error: the mail is sent without it.
            If System.IO.File.Exists(EmailHeader.FileNameAttachment_FullName) Then
                oSmtp.Message.Attachments.Add(EmailHeader.FileNameAttachment_FullName)
            End If

            ' Sends when empty data is allowed or the master data has records; otherwise nothing
            ' is sent, yet the header fields below are still updated.
            If paramEnableEmailSendWithEmptyData Then
                oSmtp.Send()
            Else
                If paramIsRptMaster_MasterData_RecordExists Then
                    oSmtp.Send()
                End If
            End If

            ' The merged subject and bodies replace the templates on the header, so the caller can
            ' keep what was sent; the HTML body stays empty in plain mode.
            Me.EmailHeader.EmailSubject = strEmailSubject
            Me.EmailHeader.EmailMessageBodyPlainText = strEmailMessageBodyPlainTextContent
            Me.EmailHeader.EmailMessageBodyHTML = strEmailMessageBodyHTMLContent

        Catch exNetEx As MailBee.SmtpMail.MailBeeSmtpNegativeResponseException
            Throw New Exception(exNetEx.Message)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Replaces each of \ ~ # % &amp; * { } / : &lt; &gt; ? | " and - with an underscore; spaces
    ''' and dots are kept, so "A/B-C.v2" becomes "A_B_C.v2".
    ''' </summary>
    Private Function DoFileNameAutoCorrection(paramFileName As String) As String
        Dim strReturn As String = String.Empty
        Dim sPattern As String = "[\\~#%&*{}/:<>?|\""""-]"
        Dim sReplacement As String = "_"
        Dim sInput As String = paramFileName
        Dim rgx As New System.Text.RegularExpressions.Regex(sPattern)
        strReturn = rgx.Replace(sInput, sReplacement)
        Return strReturn
    End Function

    ''' <summary>
    ''' Plain, case-sensitive text replacement of fixed placeholders; report dates use yyyy-MM-dd.
    ''' With title "Invoice" and document number "INV-7", "{Report_Title} for {DocumentNumber}"
    ''' becomes "Invoice for INV-7". Unknown placeholders are left unchanged.
    ''' </summary>
    Private Function DoReportMailMergeData(paramContent As String) As String
        Dim oReturn As String = paramContent
        oReturn = oReturn.Replace("{Report_Title}", Me.EmailHeader.ReportTitle)
        oReturn = oReturn.Replace("{Report_DateFrom}", Me.EmailHeader.Report_DateFrom.ToString("yyyy-MM-dd"))
        oReturn = oReturn.Replace("{Report_DateTo}", Me.EmailHeader.Report_DateTo.ToString("yyyy-MM-dd"))
        oReturn = oReturn.Replace("{Report_AsAtDate}", Me.EmailHeader.Report_AsAtDate.ToString("yyyy-MM-dd"))
        ' Uses the local machine date at the time of sending.
        oReturn = oReturn.Replace("{Report_Date_Today}", Today.ToString("yyyy-MM-dd"))

        ' After the DataRow constructor these fields are never Nothing; the checks matter for
        ' headers passed in through the other constructor.
        If Not Me.EmailHeader.DocumentCardID Is Nothing Then
            oReturn = oReturn.Replace("{DocumentCardID}", Me.EmailHeader.DocumentCardID)
        End If

        If Not Me.EmailHeader.DocumentCardName Is Nothing Then
            oReturn = oReturn.Replace("{DocumentCardName}", Me.EmailHeader.DocumentCardName)
        End If

        If Not Me.EmailHeader.DocumentNumber Is Nothing Then
            oReturn = oReturn.Replace("{DocumentNumber}", Me.EmailHeader.DocumentNumber)
        End If

        Dim strEmailSubject As String = Me.EmailHeader.EmailSubject
        ' In both non-consolidated branches the Date is turned into text by VB's implicit
        ' conversion, so its format follows the current culture, unlike the yyyy-MM-dd
        ' placeholders above.
        If IsCustomScript Then
            If IsCustomScriptEnableConsoEmail Then

                If Not strEInvoiceDateConcat Is Nothing Then

                    oReturn = oReturn.Replace("{EInvoiceDate}", strEInvoiceDateConcat)

                End If

            Else
                oReturn = oReturn.Replace("{EInvoiceDate}", EmailHeader.EInvoiceDate)

            End If

        Else
            oReturn = oReturn.Replace("{EInvoiceDate}", EmailHeader.EInvoiceDate)

        End If



        Return oReturn
    End Function
    ''' <summary>
    ''' Opens its own connection from the connection string. Only the exact text "Y" gives True: no
    ''' row (Nothing), a DBNull (empty text), any other value or any exception gives False.
    ''' </summary>
    Public Shared Function EnableReportCustomQuery(paramAcCompanyID As String,
                                                   paramMyDBConnection As AcDBConnection) As Boolean
        Dim oReturn As Boolean = False
        Dim sqlStr As String = String.Empty
        Dim oFieldValue As Object = Nothing
        Using DBXConn As New SqlClient.SqlConnection(paramMyDBConnection.DBConnectionString)
            Try
                DBXConn.Open()
                sqlStr = "SELECT EnableReportCustomQuery " &
                         "FROM AcCompanySystemSetting " &
                         "WHERE AcCompanyID = @AcCompanyID"
                Dim oMyCommand As New SqlClient.SqlCommand(sqlStr, DBXConn)
                oMyCommand.Parameters.AddWithValue("@AcCompanyID", paramAcCompanyID)
                ' ExecuteScalar reads only the first column of the first row, so with several
                ' setting rows for the company the first one returned decides.
                oFieldValue = oMyCommand.ExecuteScalar
                If Not oFieldValue Is Nothing Then
                    oReturn = oFieldValue.ToString.Equals("Y")
                End If

            Catch ex As Exception
                oReturn = False
            End Try
        End Using
        Return oReturn
    End Function

    ''' <summary>
    ''' Loads the stored procedure's result into a table named "CustomDataSource". Exceptions are
    ''' swallowed, so a failure returns whatever was loaded, an empty table if it failed before
    ''' loading.
    ''' </summary>
    Public Shared Function GetReportCustomDataSource(paramAcObjectID As String,
                                                     paramMyDBConnection As AcDBConnection) As DataTable
        Dim oReturn As New DataTable("CustomDataSource")
        Dim oMyDataReader As SqlClient.SqlDataReader = Nothing
        Using DBXConn As New SqlClient.SqlConnection(paramMyDBConnection.DBConnectionString)
            Try
                DBXConn.Open()
                Dim sqlStr As String = "EXEC pfGetAcReportQueryByObjectID_CustomDataSource @AcObjectID"
                Dim oMyCommand As New SqlClient.SqlCommand(sqlStr, DBXConn)
                oMyCommand.Parameters.AddWithValue("@AcObjectID", paramAcObjectID)
                oMyDataReader = oMyCommand.ExecuteReader
                oReturn.Load(oMyDataReader)
            Catch ex As Exception

            Finally
                ' The reader is closed in Finally so it is released even when Load throws.
                If Not oMyDataReader Is Nothing Then
                    oMyDataReader.Close()
                End If
            End Try
        End Using
        Return oReturn
    End Function

    ''' <summary>
    ''' Starts from paramDefaultStoredProcName and keeps it when the procedure returns no rows or
    ''' anything fails. Only the first row is read: IsCustom "Y" picks CustomQueryName, any other
    ''' value picks SystemQueryName, and a DBNull name yields an empty string rather than the
    ''' default.
    ''' </summary>
    Public Shared Function GetReportStoredProcName(paramAcObjectID As String,
                                                paramDataSourceName As String,
                                                paramDefaultStoredProcName As String,
                                                paramMyDBConnection As AcDBConnection) As String
        Dim oReturn As String = paramDefaultStoredProcName
        Dim oMyDataReader As SqlClient.SqlDataReader = Nothing
        Using DBXConn As New SqlClient.SqlConnection(paramMyDBConnection.DBConnectionString)
            Try
                DBXConn.Open()
                Dim sqlStr As String = "EXEC pfGetAcReportQuery @AcObjectID, @DataSourceName"
                Dim oMyCommand As New SqlClient.SqlCommand(sqlStr, DBXConn)
                oMyCommand.Parameters.AddWithValue("@AcObjectID", paramAcObjectID)
                oMyCommand.Parameters.AddWithValue("@DataSourceName", paramDataSourceName)

                oMyDataReader = oMyCommand.ExecuteReader
                If oMyDataReader.HasRows Then
                    oMyDataReader.Read()
                    If oMyDataReader.Item("IsCustom").ToString.Equals("Y") Then
                        oReturn = oMyDataReader.Item("CustomQueryName").ToString
                    Else
                        oReturn = oMyDataReader.Item("SystemQueryName").ToString
                    End If
                End If
            Catch ex As Exception

            Finally
                If Not oMyDataReader Is Nothing Then
                    oMyDataReader.Close()
                End If
            End Try
        End Using
        Return oReturn
    End Function
    ''' <summary>
    ''' Appends one row describing a data source query; the table must already define ItemNo,
    ''' DataSourceName, DataSourceQuery, DataSourceQueryFullBind, DataSourceQueryRaw, DateFrom,
    ''' DateTo and AsAtDate, or setting the item throws.
    ''' </summary>
    Public Shared Sub RegisterReportDataSource(paramDtReportDataSource As DataTable,
                                               paramItemNo As Integer,
                                               paramDataSourceName As String,
                                               paramDataSourceQuery As String,
                                               paramDataSourceQueryFullBind As String,
                                               paramDataSourceQueryRaw As String,
                                               paramDateFrom As DateTime,
                                               paramDateTo As DateTime,
                                               paramAsAtDate As DateTime)
        Dim drReport As DataRow = paramDtReportDataSource.NewRow
        drReport.Item("ItemNo") = paramItemNo
        drReport.Item("DataSourceName") = paramDataSourceName
        drReport.Item("DataSourceQuery") = paramDataSourceQuery
        drReport.Item("DataSourceQueryFullBind") = paramDataSourceQueryFullBind
        drReport.Item("DataSourceQueryRaw") = paramDataSourceQueryRaw
        drReport.Item("DateFrom") = paramDateFrom
        drReport.Item("DateTo") = paramDateTo
        drReport.Item("AsAtDate") = paramAsAtDate
        paramDtReportDataSource.Rows.Add(drReport)
    End Sub

    ' OAuth2 authentication via SmartEmailManager
    Private Sub DoReport_SendEmail_Using_OAuth2(paramEnableEmailSendWithEmptyData As Boolean,
                                                         paramIsRptMaster_MasterData_RecordExists As Boolean)
        ' OAuth2 sender: assembles the MailBee message exactly as the Basic sender does, but hands
        ' it to SmartEmailManager with the company's OAuth client and token instead of calling
        ' oSmtp.Send.
        Dim myOutgoingMailServerSMTP As String = Me.EmailHeader.OutgoingMailServerSMTP
        Dim myLoginUserName As String = Me.EmailHeader.LoginUserName
        Dim myLoginPassword As String = Me.EmailHeader.LoginPassword_Decrypted
        Dim myOutgoingMailServerPort As Integer = Me.EmailHeader.OutgoingMailServerPort
        Dim myMailServerTimeout As Integer = Me.EmailHeader.MailServerTimeout_Seconds
        Dim myEnableAuthentication As Boolean = Me.EmailHeader.EnableAuthentication
        Dim myEnableSSL As Boolean = Me.EmailHeader.EnableSSL
        Dim oSmtp As New Smtp
        Dim oServer As SmtpServer = Nothing
        If myEnableAuthentication Then
            oServer = oSmtp.SmtpServers.Add(myOutgoingMailServerSMTP, myLoginUserName, myLoginPassword)
            oServer.Port = myOutgoingMailServerPort
        Else
            oServer = oSmtp.SmtpServers.Add(myOutgoingMailServerSMTP, myOutgoingMailServerPort, SmtpServerProtocol.Smtp)
        End If
        oServer.Timeout = myMailServerTimeout
        If myEnableSSL Then
            ' Unlike the Basic sender, this mode goes on without encryption when the server does
            ' not offer STARTTLS.
            oServer.SslMode = MailBee.Security.SslStartupMode.UseStartTlsIfSupported
        End If

        oServer.MaxConnectionCount = -1
        oServer.PauseInterval = 1000
        oServer.MaxSendPerSessionCount = 50
        oSmtp.MaxThreadCount = 20

        Dim enableAddCompanyEmailSetting As Boolean = False
        ' Bare address with no display name, used both for the MailBee message and for the
        ' SmartEmailMessage.
        Dim myFrom As String = Me.EmailHeader.CompanyEmailAddress

        oSmtp.From.AsString = myFrom

        Dim strEmailSubject As String = DoReportMailMergeData(Me.EmailHeader.EmailSubject)
        Dim strEmailMessageBodyMode As String = Me.EmailHeader.EmailMessageBodyMode
        Dim strEmailMessageBodyPlainTextContent As String = DoReportMailMergeData(Me.EmailHeader.EmailMessageBodyPlainText)
        Dim strEmailMessageBodyHTMLContent As String = String.Empty

        Try
            Dim strFullListEmailTo As New System.Text.StringBuilder
            If Me.EmailHeader.Email_TO_Formatted <> String.Empty Then
                strFullListEmailTo.Append(Me.EmailHeader.Email_TO_Formatted)
            End If
            Me.EmailHeader.Email_TO_FullList_Formatted = strFullListEmailTo.ToString()

            oSmtp.Message.To.AsString = Me.EmailHeader.Email_TO_FullList_Formatted
            oSmtp.Message.Cc.AsString = Me.EmailHeader.Email_CC_Formatted
            oSmtp.Message.Bcc.AsString = Me.EmailHeader.Email_BCC_Formatted
            oSmtp.Message.Subject = strEmailSubject
            If strEmailMessageBodyMode = SystemEmailMessageBodyMode.PLAIN.ToString Then
                oSmtp.Message.BodyPlainText = strEmailMessageBodyPlainTextContent
            ElseIf strEmailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then

                ' Built without recipients, so an empty To list does not throw here as it does in
                ' the other two senders.
                Dim myEmailMessage As New System.Net.Mail.MailMessage
                myEmailMessage.From = New System.Net.Mail.MailAddress(Me.EmailHeader.CompanyEmailAddress)
                myEmailMessage.Subject = strEmailSubject
                Dim oRichEdit As New SmartAccDocumentNote
                oRichEdit.txtDocumentNote.HtmlText = Me.EmailHeader.EmailMessageBodyHTML
                Dim oRichEditExporter As New SmartRichEditMailMessageExporter(oRichEdit.txtDocumentNote, myEmailMessage)
                oRichEditExporter.Export()
                strEmailMessageBodyHTMLContent = DoReportMailMergeData(oRichEditExporter.HtmlBody)
                oSmtp.Message.BodyHtmlText = strEmailMessageBodyHTMLContent

                If enableAddCompanyEmailSetting = False Then
                    For Each oEmbeddedAttachments As SmartAttachementInfo In oRichEditExporter.EmbeddedAttachments
                        Dim paramHeaderCollection As New MailBee.Mime.HeaderCollection
                        paramHeaderCollection.Add(oEmbeddedAttachments.MimeType, oEmbeddedAttachments.MimeType, True)
                        Dim oOption As New NewAttachmentOptions
                        oSmtp.Message.Attachments.Add(oEmbeddedAttachments.Stream, oEmbeddedAttachments.ContentId, oEmbeddedAttachments.ContentId, oEmbeddedAttachments.MimeType, paramHeaderCollection, oOption)
                        enableAddCompanyEmailSetting = True
                    Next
                End If
            Else
                oSmtp.Message.BodyPlainText = strEmailMessageBodyPlainTextContent
            End If
            If System.IO.File.Exists(EmailHeader.FileNameAttachment_FullName) Then
                oSmtp.Message.Attachments.Add(EmailHeader.FileNameAttachment_FullName)
            End If

            ' Convert and send using SmartEmailManager OAuth2
            Dim mySendEmail As Boolean = paramEnableEmailSendWithEmptyData
            Dim myUseEmailManager As New SmartEmailManager
            Dim oSmartEmailMessage As New SmartEmailManager.SmartEmailMessage

            With oSmartEmailMessage
                .FromAddress = myFrom
                .ToAddresses = Me.EmailHeader.Email_TO_FullList_Formatted.Split(","c)
                .Subject = strEmailSubject
                If strEmailMessageBodyMode = SystemEmailMessageBodyMode.PLAIN.ToString Then
                    .Body = strEmailMessageBodyPlainTextContent
                    .IsHtml = False
                ElseIf strEmailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then
                    .Body = strEmailMessageBodyHTMLContent
                    .IsHtml = True
                Else
                    .Body = strEmailMessageBodyPlainTextContent
                    .IsHtml = False
                End If

                .CcAddresses = Me.EmailHeader.Email_CC_Formatted.Split(","c)
                .BccAddresses = Me.EmailHeader.Email_BCC_Formatted.Split(","c)

                ' Assign the MailMessage object
                .MyMailMessage = oSmtp.Message
            End With
            ' Discards every telemetry event.
            Dim telemetryCallback As Action(Of SmartEmailManager.TelemetryEvent) = Sub(t)
                                                                                   End Sub
            ' Declared As Object, so Success and ErrorMessage are read through late binding on
            ' whatever SendEmailAsync returns.
            Dim oSendEmailResult As Object = Nothing
            Try
                ' Same rule as the Basic sender: send when empty data is allowed, else only when
                ' master data exists. Task.Run runs the async call on the thread pool, so blocking
                ' on GetResult does not wait on a continuation that needs the calling thread.
                If mySendEmail Then
                    oSendEmailResult = Task.Run(Function() myUseEmailManager.SendEmailAsync(Me.EmailHeader.MyCompanyEmailSetting.MyAcEmailOAuthClient,
                                                                              Me.EmailHeader.MyCompanyEmailSetting.MyAcEmailOAuthToken,
                                                                              oSmartEmailMessage,
                                                                              "common",
                                                                              "offline_access https://outlook.office.com/SMTP.Send",
                                                                              Nothing,
                                                                              Nothing,
                                                                              Nothing,
                                                                              3,
                                                                              500,
                                                                              telemetryCallback,
                                                                              _dbConnection)).GetAwaiter().GetResult()
                ElseIf paramIsRptMaster_MasterData_RecordExists Then
                    oSendEmailResult = Task.Run(Function() myUseEmailManager.SendEmailAsync(Me.EmailHeader.MyCompanyEmailSetting.MyAcEmailOAuthClient,
                                                                              Me.EmailHeader.MyCompanyEmailSetting.MyAcEmailOAuthToken,
                                                                              oSmartEmailMessage,
                                                                              "common",
                                                                              "offline_access https://outlook.office.com/SMTP.Send",
                                                                              Nothing,
                                                                              Nothing,
                                                                              Nothing,
                                                                              3,
                                                                              500,
                                                                              telemetryCallback,
                                                                              _dbConnection)).GetAwaiter().GetResult()
                End If
                ' Stays Nothing when no send was attempted; a result that reports failure is
                ' turned into an exception carrying its ErrorMessage.
                If Not oSendEmailResult Is Nothing Then
                    If Not oSendEmailResult.Success Then
                        Throw New Exception(oSendEmailResult.ErrorMessage)
                    End If
                End If
            Catch exSend As Exception
                Throw New Exception(exSend.Message)
            End Try

            ' Reached only after a successful send or a skipped one, since every failure above
            ' throws first.
            Me.EmailHeader.EmailSubject = strEmailSubject
            Me.EmailHeader.EmailMessageBodyPlainText = strEmailMessageBodyPlainTextContent
            Me.EmailHeader.EmailMessageBodyHTML = strEmailMessageBodyHTMLContent

        Catch exNetEx As MailBee.SmtpMail.MailBeeSmtpNegativeResponseException
            Throw New Exception(exNetEx.Message)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ' Email service API via SmartEmailManager
    Private Sub DoReport_SendEmail_Using_ServiceApi(paramEnableEmailSendWithEmptyData As Boolean,
                                                     paramIsRptMaster_MasterData_RecordExists As Boolean)

        ' ServiceApi sender: the message goes through the company's email service client rather
        ' than SMTP, with recipients, inline images and the PDF path carried on a
        ' SmartEmailMessage.
        Dim myOutgoingMailServerSMTP As String = Me.EmailHeader.OutgoingMailServerSMTP
        Dim myLoginUserName As String = Me.EmailHeader.LoginUserName
        Dim myLoginPassword As String = Me.EmailHeader.LoginPassword_Decrypted
        Dim myOutgoingMailServerPort As Integer = Me.EmailHeader.OutgoingMailServerPort
        Dim myMailServerTimeout As Integer = Me.EmailHeader.MailServerTimeout_Seconds
        Dim myEnableAuthentication As Boolean = Me.EmailHeader.EnableAuthentication
        Dim myEnableSSL As Boolean = Me.EmailHeader.EnableSSL
        Dim oSmtp As New Smtp
        Dim oServer As SmtpServer = Nothing
        If myEnableAuthentication Then
            oServer = oSmtp.SmtpServers.Add(myOutgoingMailServerSMTP, myLoginUserName, myLoginPassword)
            oServer.Port = myOutgoingMailServerPort
        Else
            oServer = oSmtp.SmtpServers.Add(myOutgoingMailServerSMTP, myOutgoingMailServerPort, SmtpServerProtocol.Smtp)
        End If
        oServer.Timeout = myMailServerTimeout
        If myEnableSSL Then
            oServer.SslMode = MailBee.Security.SslStartupMode.UseStartTlsIfSupported
        End If

        oServer.MaxConnectionCount = -1
        oServer.PauseInterval = 1000
        oServer.MaxSendPerSessionCount = 50
        oSmtp.MaxThreadCount = 20

        Dim myFrom As String = Me.EmailHeader.CompanyEmailAddress

        oSmtp.From.AsString = myFrom

        Dim strEmailSubject As String = DoReportMailMergeData(Me.EmailHeader.EmailSubject)
        Dim strEmailMessageBodyMode As String = Me.EmailHeader.EmailMessageBodyMode
        Dim strEmailMessageBodyPlainTextContent As String = DoReportMailMergeData(Me.EmailHeader.EmailMessageBodyPlainText)
        Dim strEmailMessageBodyHTMLContent As String = String.Empty

        Try
            Dim strFullListEmailTo As New System.Text.StringBuilder
            If Me.EmailHeader.Email_TO_Formatted <> String.Empty Then
                strFullListEmailTo.Append(Me.EmailHeader.Email_TO_Formatted)
            End If
            Me.EmailHeader.Email_TO_FullList_Formatted = strFullListEmailTo.ToString()

            oSmtp.Message.To.AsString = Me.EmailHeader.Email_TO_FullList_Formatted
            oSmtp.Message.Cc.AsString = Me.EmailHeader.Email_CC_Formatted
            oSmtp.Message.Bcc.AsString = Me.EmailHeader.Email_BCC_Formatted
            oSmtp.Message.Subject = strEmailSubject

            Dim arrToAddresses As String() = Me.EmailHeader.Email_TO_FullList_Formatted.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToArray()
            Dim arrCcAddresses As String() = Me.EmailHeader.Email_CC_Formatted.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToArray()
            Dim arrBccAddresses As String() = Me.EmailHeader.Email_BCC_Formatted.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToArray()

            Dim oSmartEmailMessage As New SmartEmailManager.SmartEmailMessage With {
                .FromAddress = myFrom,
                .ToAddresses = arrToAddresses,
                .CcAddresses = If(arrCcAddresses.Length > 0, arrCcAddresses, Nothing),
                .BccAddresses = If(arrBccAddresses.Length > 0, arrBccAddresses, Nothing),
                .Subject = strEmailSubject
            }

            ' Set body and inline images
            If strEmailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then
                Dim oRichEdit As New SmartAccDocumentNote
                oRichEdit.txtDocumentNote.HtmlText = Me.EmailHeader.EmailMessageBodyHTML
                ' This MailMessage(from, to) constructor throws when the To text is empty, so HTML
                ' mode needs at least one recipient.
                Dim myEmailMessage As New System.Net.Mail.MailMessage(Me.EmailHeader.CompanyEmailAddress, Me.EmailHeader.Email_TO_FullList_Formatted)
                Dim oRichEditExporter As New SmartRichEditMailMessageExporter(oRichEdit.txtDocumentNote, myEmailMessage)
                oRichEditExporter.Export()
                strEmailMessageBodyHTMLContent = DoReportMailMergeData(oRichEditExporter.HtmlBody)

                ' Export inline images as attachments with Content-ID
                Dim embeddedImages As List(Of SmartEmailAttachment) = SmartEmailManager.ExportInlineImagesToSmartAttachments(oRichEditExporter.EmbeddedAttachments)
                ' Inline images become the message's attachment list here; outside HTML mode no
                ' inline images are attached.
                oSmartEmailMessage.Body = strEmailMessageBodyHTMLContent
                oSmartEmailMessage.IsHtml = True
                oSmartEmailMessage.Attachments = embeddedImages
            End If

            ' Sets the body again for every mode; for HTML it repeats the values above, and any
            ' other mode falls back to the plain text.
            If strEmailMessageBodyMode = SystemEmailMessageBodyMode.PLAIN.ToString Then
                oSmartEmailMessage.Body = strEmailMessageBodyPlainTextContent
                oSmartEmailMessage.IsHtml = False
            ElseIf strEmailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then
                oSmartEmailMessage.Body = strEmailMessageBodyHTMLContent
                oSmartEmailMessage.IsHtml = True
            Else
                oSmartEmailMessage.Body = strEmailMessageBodyPlainTextContent
                oSmartEmailMessage.IsHtml = False
            End If

            If System.IO.File.Exists(EmailHeader.FileNameAttachment_FullName) Then
                oSmtp.Message.Attachments.Add(EmailHeader.FileNameAttachment_FullName)
            End If
            ' Add server-side attachment files
            Dim attachmentFilePaths As New List(Of String)
            ' The PDF is passed as a file path rather than bytes, and only when the path is
            ' non-blank and the file exists at this moment.
            If Not String.IsNullOrWhiteSpace(Me.EmailHeader.FileNameAttachment_FullName) AndAlso System.IO.File.Exists(Me.EmailHeader.FileNameAttachment_FullName) Then
                attachmentFilePaths.Add(Me.EmailHeader.FileNameAttachment_FullName)
            End If
            oSmartEmailMessage.AttachmentFilePaths = attachmentFilePaths

            ' Convert and send using SmartEmailManager Service API
            Dim mySendEmail As Boolean = paramEnableEmailSendWithEmptyData
            Dim myUseEmailManager As New SmartEmailManager
            Dim telemetryCallback As Action(Of SmartEmailManager.TelemetryEvent) = Sub(t)
                                                                                   End Sub
            Dim oSendEmailResult As Object = Nothing
            Try
                ' Same send rule as the other senders; the result is checked below and a reported
                ' failure throws with its ErrorMessage.
                If mySendEmail Then
                    oSendEmailResult = Task.Run(Function() myUseEmailManager.SendEmailViaServiceAsync(Me.EmailHeader.MyCompanyEmailSetting.MyAcEmailServiceClient,
                                                                                        oSmartEmailMessage,
                                                                                        Nothing,
                                                                                        3,
                                                                                        500,
                                                                                        telemetryCallback,
                                                                                        _dbConnection)).GetAwaiter().GetResult()
                ElseIf paramIsRptMaster_MasterData_RecordExists Then
                    oSendEmailResult = Task.Run(Function() myUseEmailManager.SendEmailViaServiceAsync(Me.EmailHeader.MyCompanyEmailSetting.MyAcEmailServiceClient,
                                                                                        oSmartEmailMessage,
                                                                                        Nothing,
                                                                                        3,
                                                                                        500,
                                                                                        telemetryCallback,
                                                                                        _dbConnection)).GetAwaiter().GetResult()
                End If
                If Not oSendEmailResult Is Nothing Then
                    If Not oSendEmailResult.Success Then
                        Throw New Exception(oSendEmailResult.ErrorMessage)
                    End If
                End If
            Catch exSend As Exception
                Throw New Exception(exSend.Message)
            End Try

            ' The merged subject and bodies replace the templates only after the send step
            ' finishes without an exception.
            Me.EmailHeader.EmailSubject = strEmailSubject
            Me.EmailHeader.EmailMessageBodyPlainText = strEmailMessageBodyPlainTextContent
            Me.EmailHeader.EmailMessageBodyHTML = strEmailMessageBodyHTMLContent

        Catch exNetEx As MailBee.SmtpMail.MailBeeSmtpNegativeResponseException
            Throw New Exception(exNetEx.Message)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

End Class

''' <summary>
''' Produces one scheduled report email from a header DataRow. The constructor copies the header
''' columns into a SmartEmailScheduleHeader and prepares an empty Stimulsoft report and DataSet.
''' Callers then add recipients and report data sources from DataTables and register data tables
''' into dsReport. DoReport_Build loads the stored layout, renders it, exports it to a PDF or Excel
''' file under the application folder, and records the file path and bytes on the header.
''' DoReport_SendEmail, or its async counterpart, then sends through basic SMTP, OAuth2 or a service
''' API as chosen by the company email setting's AuthMethod, merging report placeholders into the
''' subject and body and attaching the exported file, so DoReport_Build must run first and needs a
''' ReportParams table with at least one row.
''' </summary>
Public Class SmartEmailScheduleManager
#Region "Declaration"
    ''' <summary>
    ''' Holds the schedule header. The constructor fills it from the header row, and the build and
    ''' send methods later write results back into it: FileBatchID, the attachment names and bytes,
    ''' the full recipient list, and the merged subject and body.
    ''' </summary>
    Private FEmailHeader As SmartEmailScheduleHeader
    ''' <summary>
    ''' Appended to by DoAddEmailRecipients. Every send path adds each entry to the To list after
    ''' the header's own Email_TO addresses.
    ''' </summary>
    Private FEmailRecipients As List(Of SmartEmailScheduleRecipient)
    ''' <summary>
    ''' Appended to by DoAddEmailReportDataSources. Within this class, only entries whose
    ''' DataSourceName is exactly "ReportParams" are read, by DoAddReportData_ReportParams.
    ''' </summary>
    Private FEmailReportDataSources As List(Of SmartEmailScheduleReportDataSource)

    ''' <summary>
    ''' Created by DoStiReport_Init in the constructor. DoReport_Build registers dsReport on it,
    ''' loads the stored layout, renders it and exports the result.
    ''' </summary>
    Private FRptMaster As Stimulsoft.Report.StiReport
    ''' <summary>
    ''' Tables in this DataSet are keyed by name. DoRegisterData replaces any existing table of the
    ''' same name, so each name appears at most once.
    ''' </summary>
    Private FdsReport As DataSet
    Private FdtReportParams As DataTable

    Public Property EmailHeader As SmartEmailScheduleHeader
        Get
            Return FEmailHeader
        End Get
        Set(value As SmartEmailScheduleHeader)
            FEmailHeader = value
        End Set
    End Property

    Public Property EmailRecipients As List(Of SmartEmailScheduleRecipient)
        Get
            Return FEmailRecipients
        End Get
        Set(value As List(Of SmartEmailScheduleRecipient))
            FEmailRecipients = value
        End Set
    End Property

    Public Property EmailReportDataSource As List(Of SmartEmailScheduleReportDataSource)
        Get
            Return FEmailReportDataSources
        End Get
        Set(value As List(Of SmartEmailScheduleReportDataSource))
            FEmailReportDataSources = value
        End Set
    End Property

    Public Property RptMaster As Stimulsoft.Report.StiReport
        Get
            Return FRptMaster
        End Get
        Set(value As Stimulsoft.Report.StiReport)
            FRptMaster = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor creates this DataSet. Assigning a new one afterwards discards every table
    ''' already registered through DoRegisterData.
    ''' </summary>
    Public Property dsReport As DataSet
        Get
            Return FdsReport
        End Get
        Set(value As DataSet)
            FdsReport = value
        End Set
    End Property

    ''' <summary>
    ''' Received from the caller and passed on to AcCompanyEmailSetting and to the SmartEmailManager
    ''' send calls. This class never opens or closes it.
    ''' </summary>
    Private _dbConnection As SqlClient.SqlConnection
    ''' <summary>
    ''' Email process status codes with explicit numbers from 1 to 8, so a stored number always maps
    ''' to the same member.
    ''' </summary>
    Public Enum SystemEmailProcessStatus
        [NEW] = 1
        DRAFT = 2
        SCHEDULED = 3 'SCHEDULED INDICATE APPROVED BY FIRST LAYER, only approved document can pass to second layer (READY)
        READY = 4 : PENDING = 5 'READY OR PENDING INDICATE EMAIL QUEUE, IF THE PROCESS IS RUNNING AND THE STATUS STILL IN READY/PENDING THEN IT IS IN QUEUE
        SUCCESS = 6 : FAILED = 7 : ABORT = 8
    End Enum

    ''' <summary>
    ''' Marks whether an email process was started manually (1) or automatically (2).
    ''' </summary>
    Public Enum SystemEmailProcessMethod
        MANUAL = 1 : AUTO = 2
    End Enum

    '2025-10-06
    Public Enum SystemEmailMessageBodyMode
        ''' <summary>
        ''' The send methods compare the header's EmailMessageBodyMode text against PLAIN.ToString
        ''' and HTML.ToString. The stored value must therefore read exactly "PLAIN" or "HTML"; any
        ''' other text is sent as plain text.
        ''' </summary>
        PLAIN = 1
        HTML = 2
    End Enum

#End Region


    ''' <summary>
    ''' Every column read below must exist in paramHeaderRow, or the DataRow indexer throws. String
    ''' fields turn DBNull into an empty string through ToString. Convert.ToInt32,
    ''' Convert.ToDateTime and the DirectCast to Byte() all throw on DBNull, so those columns must
    ''' hold values. ReportExportFormat is the only column allowed to be absent.
    ''' </summary>
    Public Sub New(ByVal paramHeaderRow As DataRow, ByVal paramDbConnection As SqlClient.SqlConnection)
        _dbConnection = paramDbConnection
        dsReport = New DataSet("DSReport")
        DoStiReport_Init()
        ' All three collections start empty so the DoAdd methods can append to them. Without this,
        ' a send would fail when it counts FEmailRecipients.
        FEmailHeader = New SmartEmailScheduleHeader : FEmailRecipients = New List(Of SmartEmailScheduleRecipient) : FEmailReportDataSources = New List(Of SmartEmailScheduleReportDataSource)

        With FEmailHeader
            .AcCompanyID = paramHeaderRow("AcCompanyID").ToString
            .AcEmailScheduleMID = paramHeaderRow("AcEmailScheduleMID").ToString
            .AcEmailScheduleMDesc = paramHeaderRow("AcEmailScheduleMDesc").ToString
            .AcCompanyEmailSettingID = paramHeaderRow("AcCompanyEmailSettingID").ToString
            .AcCompanyEmailMessageID = paramHeaderRow("AcCompanyEmailMessageID").ToString
            .Email_TO = paramHeaderRow("Email_TO").ToString
            .AcObjectID = paramHeaderRow("AcObjectID").ToString
            .AcReportFormatID = paramHeaderRow("AcReportFormatID").ToString
            .AcUserID = paramHeaderRow("AcUserID").ToString : .AcUserName = paramHeaderRow("AcUserName").ToString

            .CompanyEmailAddress = paramHeaderRow("CompanyEmailAddress").ToString : .CompanyEmailName = paramHeaderRow("CompanyEmailName").ToString
            .OutgoingMailServerSMTP = paramHeaderRow("OutgoingMailServerSMTP").ToString
            ' Port, timeout, ItemNo and the date columns are converted strictly, so a DBNull in
            ' any of them stops construction with an exception.
            .OutgoingMailServerPort = Convert.ToInt32(paramHeaderRow("OutgoingMailServerPort"))
            .MailServerTimeout = Convert.ToInt32(paramHeaderRow("MailServerTimeout"))
            .IsEnableAuthentication = paramHeaderRow("IsEnableAuthentication").ToString
            .LoginUserName = paramHeaderRow("LoginUserName").ToString : .LoginPassword = paramHeaderRow("LoginPassword").ToString
            .IsEnableSSL = paramHeaderRow("IsEnableSSL").ToString

            .EmailSubject = paramHeaderRow("EmailSubject").ToString
            .EmailMessageBodyMode = paramHeaderRow("EmailMessageBodyMode").ToString
            .EmailMessageBodyPlainText = paramHeaderRow("EmailMessageBodyPlainText").ToString
            .EmailMessageBodyHTML = paramHeaderRow("EmailMessageBodyHTML").ToString

            .Email_CC = paramHeaderRow("Email_CC").ToString : .Email_BCC = paramHeaderRow("Email_BCC").ToString
            .ItemNo = Convert.ToInt32(paramHeaderRow("ItemNo"))
            ' Convert.ToInt32 on a Decimal rounds to the nearest even integer. For example, 2.5
            ' becomes 2 and 3.5 becomes 4.
            .ItemDisplaySeq = Convert.ToInt32(Convert.ToDecimal(paramHeaderRow("ItemDisplaySeq"))) 'TYPE CONVERSION REQUIRED FOR DECIMAL
            .ScheduleDate = Convert.ToDateTime(paramHeaderRow("ScheduleDate")) : .ScheduleDateTime = Convert.ToDateTime(paramHeaderRow("ScheduleDateTime"))

            .Report_AsAtDate = Convert.ToDateTime(paramHeaderRow("Report_AsAtDate"))
            .Report_DateFrom = Convert.ToDateTime(paramHeaderRow("Report_DateFrom"))
            .Report_DateTo = Convert.ToDateTime(paramHeaderRow("Report_DateTo"))
            .ReportTitle = paramHeaderRow("ReportTitle").ToString
            ' Holds the compressed, XML-serialized report layout that DoReport_Build later
            ' decompresses and loads. A DBNull here makes the cast throw.
            .ReportFormat = DirectCast(paramHeaderRow("ReportFormat"), Byte())

            '2025-11-06
            If paramHeaderRow.Table.Columns.Contains("ReportExportFormat") AndAlso paramHeaderRow("ReportExportFormat") IsNot DBNull.Value AndAlso Not String.IsNullOrWhiteSpace(paramHeaderRow("ReportExportFormat").ToString()) Then
                ' The value is normalised before it is stored. For example, " xlsx " is stored as
                ' "XLSX". A missing, null or blank column falls back to "PDF".
                .ReportExportFormat = paramHeaderRow("ReportExportFormat").ToString().Trim().ToUpper()
            Else
                .ReportExportFormat = "PDF"
            End If

            ' Must come after the other assignments because it reads AcCompanyEmailSettingID and
            ' AcCompanyID set above. Its AuthMethod later decides which send path runs.
            .MyCompanyEmailSetting = New AcCompanyEmailSetting(.AcCompanyEmailSettingID, .AcCompanyID, _dbConnection) 'OBJECT PROPERTY BINDING TO EMAIL QUEUE
        End With
    End Sub

    ''' <summary>
    ''' Gives the constructor a fresh report using engine V2 and VB scripting, with both alias and
    ''' name set to "Report". The real layout is loaded over it in DoReport_Build.
    ''' </summary>
    Private Sub DoStiReport_Init()
        FRptMaster = New Stimulsoft.Report.StiReport
        With FRptMaster
            .EngineVersion = Stimulsoft.Report.Engine.StiEngineVersion.EngineV2
            .ScriptLanguage = Stimulsoft.Report.StiReportLanguageType.VB
            .ReportAlias = "Report" : .ReportName = "Report"
        End With
    End Sub

#Region "Methods : DoAddEmailRecipients"
    ''' <summary>
    ''' Appends one recipient per row and never clears the list, so calling this twice with the same
    ''' table adds each recipient twice. An empty table adds nothing. Any failure is rethrown as a
    ''' new Exception that carries only the message text.
    ''' </summary>
    Public Sub DoAddEmailRecipients(ByVal paramEmailRecipients As DataTable)
        Try
            For Each drRow As DataRow In paramEmailRecipients.Rows
                Dim EmailRecipientData As New SmartEmailScheduleRecipient
                EmailRecipientData.AcEmailScheduleMID = drRow("AcEmailScheduleMID").ToString
                ' Both item numbers are converted strictly, so a DBNull in either column aborts
                ' the whole call. Rows appended before the failing row stay in the list.
                EmailRecipientData.AcEmailScheduleRecipient_ItemNo = Convert.ToInt32(drRow("AcEmailScheduleRecipient_ItemNo"))
                EmailRecipientData.AcEmailRecipientD_ItemNo = Convert.ToInt32(drRow("AcEmailRecipientD_ItemNo"))
                EmailRecipientData.AcEmailRecipientMID = drRow("AcEmailRecipientMID").ToString
                EmailRecipientData.AcEmailRecipientID = drRow("AcEmailRecipientID").ToString
                EmailRecipientData.AcEmailRecipientName = drRow("AcEmailRecipientName").ToString
                EmailRecipientData.Email = drRow("Email").ToString
                EmailRecipientData.AcCompanyID = drRow("AcCompanyID").ToString
                FEmailRecipients.Add(EmailRecipientData)
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub
#End Region

#Region "Methods : DoAddEmailReportDataSources"
    ''' <summary>
    ''' Appends one data source per row and never clears the list. DataSourceObject is optional,
    ''' while every other column must be present and the number and date columns must be non-null.
    ''' </summary>
    Public Sub DoAddEmailReportDataSources(ByVal paramEmailReportDataSources As DataTable)
        Try
            For Each drRow As DataRow In paramEmailReportDataSources.Rows
                Dim EmailReportDataSource As New SmartEmailScheduleReportDataSource
                With EmailReportDataSource
                    .AcEmailScheduleDReportQueryID = drRow("AcEmailScheduleDReportQueryID").ToString
                    .AcEmailScheduleMID = drRow("AcEmailScheduleMID").ToString
                    .ItemNo = Convert.ToInt32(drRow("ItemNo"))
                    ' Converted directly here, unlike the header's ItemDisplaySeq. A decimal value
                    ' is still rounded by Convert.ToInt32, for example 1.5 becomes 2.
                    .ItemDisplaySeq = Convert.ToInt32(drRow("ItemDisplaySeq"))

                    .Report_AsAtDate = Convert.ToDateTime(drRow("Report_AsAtDate"))
                    .Report_DateFrom = Convert.ToDateTime(drRow("Report_DateFrom"))
                    .Report_DateTo = Convert.ToDateTime(drRow("Report_DateTo"))
                    .DataSourceName = drRow("DataSourceName").ToString
                    .DataSourceQuery = drRow("DataSourceQuery").ToString
                    .DataSourceQueryPartialBinded = drRow("DataSourceQueryPartialBinded").ToString
                    .DataSourceQueryRaw = drRow("DataSourceQueryRaw").ToString

                    ' Checked first because DirectCast to Byte() throws on DBNull. When the column
                    ' is null, the property is simply left unassigned.
                    If drRow("DataSourceObject") IsNot DBNull.Value Then
                        .DataSourceObject = DirectCast(drRow("DataSourceObject"), Byte())
                    End If

                    .AcCompanyID = drRow("AcCompanyID").ToString
                End With
                FEmailReportDataSources.Add(EmailReportDataSource)
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub
#End Region

#Region "Method : DoReportFind"
    ''' <summary>
    ''' This and the two wrappers below all delegate to DoRegisterData, so each registers the table
    ''' under the given name and replaces any earlier table with that name.
    ''' </summary>
    Public Sub DoAddReportData_CompanyProfile(ByVal paramCompany As DataTable, ByVal paramDataSourceName As String)
        DoRegisterData(paramCompany, paramDataSourceName)
    End Sub

    Public Sub DoAddReportData_UserProfile(ByVal paramUser As DataTable, ByVal paramDataSourceName As String)
        DoRegisterData(paramUser, paramDataSourceName)
    End Sub

    ''' <summary>
    ''' Every data source named exactly "ReportParams" (case-sensitive) has its DataSourceObject
    ''' passed through SmartLib.Decompress and deserialized into a SerializeReportDataset. The
    ''' ReportParams table inside that dataset is then registered. If several entries match, each
    ''' registration replaces the previous one, so the last entry wins.
    ''' </summary>
    Public Sub DoAddReportData_ReportParams()
        Try
            For Each drRow As SmartEmailScheduleReportDataSource In FEmailReportDataSources
                If drRow.DataSourceName.Equals("ReportParams") Then
                    Dim SerializeReportDataset As New SerializeReportDataset
                    SerializeReportDataset = GenericXmlSerializer.DeserializeObject(Of SerializeReportDataset)(SmartLib.Decompress(drRow.DataSourceObject))
                    If SerializeReportDataset.DsReport.Tables("ReportParams") IsNot Nothing Then
                        ' Copy is needed because a DataTable can belong to only one DataSet.
                        ' Adding the deserialized dataset's own table to dsReport would throw.
                        DoRegisterData(SerializeReportDataset.DsReport.Tables("ReportParams").Copy, "ReportParams")
                    End If
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    Public Sub DoAddReportData(ByVal paramUser As DataTable, ByVal paramDataSourceName As String)
        DoRegisterData(paramUser, paramDataSourceName)
    End Sub

    ''' <summary>
    ''' Renames dt, then removes any ReportMasterData table and all relations on every call. Only
    ''' then does it replace a same-named table and add dt. For example, registering "Company", then
    ''' "ReportMasterData", then "User" leaves only Company and User, because the third call removes
    ''' ReportMasterData. dt must not already belong to another DataSet, or Tables.Add throws.
    ''' </summary>
    Private Sub DoRegisterData(ByVal dt As DataTable, ByVal sDataTableName As String)
        Try
            dt.TableName = sDataTableName
            If dsReport.Tables("ReportMasterData") IsNot Nothing Then dsReport.Tables.Remove("ReportMasterData")
            ' Relations are cleared first because DataTableCollection.Remove refuses to remove a
            ' table that a relation still references.
            dsReport.Relations.Clear()
            If dsReport.Tables(sDataTableName) IsNot Nothing Then
                ' Constraints on every table are cleared, not only on the target, so that
                ' foreign-key constraints pointing at it no longer block its removal. Unique
                ' constraints are dropped along with them.
                For Each nTable As DataTable In dsReport.Tables
                    dsReport.Tables(nTable.TableName).Constraints.Clear()
                Next
                dsReport.Tables.Remove(sDataTableName)
            End If

            dsReport.Tables.Add(dt)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub
#End Region

#Region "Method : DoReport_Build"
    ''' <summary>
    ''' Expects dsReport to contain a ReportParams table with at least one row, and expects the
    ''' header's ReportFormat bytes to be set. The data is registered before the layout is loaded
    ''' and rendered, then exported to disk. Finally the header's attachment name, full path and
    ''' file bytes are set for the send methods.
    ''' </summary>
    Public Sub DoReport_Build()
        Try
            RptMaster.RegData(dsReport, False)

            Dim SerializeStiReportFormat As New SerializeStiReportFormat
            ' Reverses the storage format: the header bytes go through SmartLib.Decompress, the
            ' result is XML-deserialized, and its ReportFormat is handed to StiReport.Load.
            SerializeStiReportFormat = GenericXmlSerializer.DeserializeObject(Of SerializeStiReportFormat)(SmartLib.Decompress(FEmailHeader.ReportFormat))
            RptMaster.Load(SerializeStiReportFormat.ReportFormat)

            RptMaster.Render(False)

            'Export and Save to FilePath
            Dim oSettings As Stimulsoft.Report.Export.StiExportSettings
            Dim oReportExportFormat As Stimulsoft.Report.StiExportFormat
            '2025-11-06
            If EmailHeader.IsExcelFormat Then
                oSettings = New Stimulsoft.Report.Export.StiExcelExportSettings With {.ExportPageBreaks = False}
                oReportExportFormat = Stimulsoft.Report.StiExportFormat.Excel
            Else
                oSettings = New Stimulsoft.Report.Export.StiPdfExportSettings
                oReportExportFormat = Stimulsoft.Report.StiExportFormat.Pdf
            End If

            '2025-11-18 : FILE BATCH ID TO ENSURE ALL FILE IN THE BATCH USE SAME FOLDER
            Dim sFileBatchID As String = String.Format("{0}_{1}", Now.ToString("yyyyMMdd_hhmmss"), Guid.NewGuid().ToString().Substring(0, 6))
            ' Stored on the header so that the folder path below, and any later step reading
            ' FileBatchID, use the same value. The timestamp part is 15 characters. With the
            ' underscore and the first six GUID characters, the ID is 22 characters long, and the
            ' GUID part separates runs that start in the same second.
            EmailHeader.FileBatchID = sFileBatchID

            '2025-11-04
            Dim sFilePath As String = String.Format("{0}\Email\Schedule\{1}\{2}", Application.StartupPath, EmailHeader.AcObjectID, EmailHeader.FileBatchID)

            '2025-11-06
            Dim sFileExtension As String = EmailHeader.AttachmentFileExtension '.pdf or .xlsx
            ' The file goes to StartupPath\Email\Schedule\<AcObjectID>\<FileBatchID>\ and takes
            ' its extension from the header's AttachmentFileExtension.
            Dim sFileName As String = String.Empty
            Dim sFileNameFullName As String
            Dim sFullFilePath As String

            Dim sReportTitle As String = EmailHeader.ReportTitle
            Dim sAcReportFormatID As String = EmailHeader.AcReportFormatID

            ' Only the first row of ReportParams is read. A missing table or an empty table makes
            ' this line throw, which the Catch rewraps.
            Dim drONE_RECORD_REPORT_PARAMS As DataRow = dsReport.Tables("ReportParams").Rows(0) 'TAKE SQL RESULT ON 1 RECORD
            Dim dtReport_DateFrom As Date = New Date
            Dim dtReport_DateTo As Date = New Date
            Dim dtReport_AsAtDate As Date = New Date
            ' Each date is read only if the matching column exists. Otherwise it keeps the default
            ' Date value. A DBNull in an existing column makes Convert.ToDateTime throw.
            If drONE_RECORD_REPORT_PARAMS.Table.Columns.IndexOf("DateFrom") >= 0 Then dtReport_DateFrom = Convert.ToDateTime(drONE_RECORD_REPORT_PARAMS("DateFrom"))
            If drONE_RECORD_REPORT_PARAMS.Table.Columns.IndexOf("DateTo") >= 0 Then dtReport_DateTo = Convert.ToDateTime(drONE_RECORD_REPORT_PARAMS("DateTo"))
            If drONE_RECORD_REPORT_PARAMS.Table.Columns.IndexOf("AsAtDate") >= 0 Then dtReport_AsAtDate = Convert.ToDateTime(drONE_RECORD_REPORT_PARAMS("AsAtDate"))

            ' The report title becomes the file name after forbidden characters are replaced. For
            ' example, "Sales A/R: 2-Week" becomes "Sales A_R_ 2_Week".
            sFileName = DoFileNameAutoCorrection(sReportTitle)
            ' Example: folder ...\Batch, title "Aging" and extension ".pdf" give
            ' ...\Batch\Aging.pdf.
            sFileNameFullName = String.Format("{0}\{1}{2}", sFilePath, sFileName, sFileExtension)

            ' CreateDirectory builds every missing level of the nested path, including the new
            ' batch folder.
            If Not IO.Directory.Exists(sFilePath) Then
                IO.Directory.CreateDirectory(sFilePath)
            End If

            ' Writes the rendered report to disk in the format chosen above. The send methods
            ' attach this file by path.
            RptMaster.ExportDocument(oReportExportFormat, sFileNameFullName, oSettings)

            ' FileNameAttachment holds only the name and extension. FileNameAttachment_FullName
            ' holds the full disk path that every send path attaches.
            EmailHeader.FileNameAttachment = String.Format("{0}{1}", sFileName, sFileExtension)
            EmailHeader.FileNameAttachment_FullName = sFileNameFullName

            'SET ATTACHMENT
            Using oStream As New IO.FileStream(sFileNameFullName, IO.FileMode.Open, IO.FileAccess.Read) 'Read file from the original location
                ' The upper bound Length - 1 gives an array of exactly Length bytes. CInt throws
                ' OverflowException for files larger than Integer.MaxValue bytes.
                Dim DataByte() As Byte = New Byte(CInt(oStream.Length) - 1) {}
                oStream.Read(DataByte, 0, CInt(oStream.Length))
                oStream.Close()

                ' Keeps the exported file's bytes on the header as well, in addition to the path
                ' stored above.
                EmailHeader.FileAttachment = DataByte
                DataByte = Nothing
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub
#End Region

#Region "Method : DoReport_SendEmail"
    ''' <summary>
    ''' Chooses the send path from AuthMethod with case-sensitive matching. "Basic", "OAuth2" and
    ''' "ServiceApi" are recognised, and any other value uses basic SMTP. The two Boolean flags are
    ''' passed through unchanged and decide inside each path whether anything is actually sent.
    ''' </summary>
    Public Sub DoReport_SendEmail(ByVal paramEnableEmailSendWithEmptyData As Boolean, ByVal paramIsRptMaster_MasterData_RecordExists As Boolean)
        '2026-02-20
        If EmailHeader.MyCompanyEmailSetting.AuthMethod.Equals("Basic") Then
            DoReport_SendEmail_Using_BasicAuth(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists)
        ElseIf EmailHeader.MyCompanyEmailSetting.AuthMethod.Equals("OAuth2") Then
            DoReport_SendEmail_Using_OAuth2(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists)
        ElseIf EmailHeader.MyCompanyEmailSetting.AuthMethod.Equals("ServiceApi") Then
            ' Blocks until the service-API task completes. GetAwaiter().GetResult rethrows that
            ' task's exception directly rather than wrapping it in an AggregateException.
            DoReport_SendEmail_Using_ServiceApi(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists).GetAwaiter().GetResult()
        Else 'DEFAULT TO BASIC AUTH IF METHOD NOT DEFINED
            DoReport_SendEmail_Using_BasicAuth(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists)
        End If
    End Sub

    ''' <summary>
    ''' Builds and sends a MailBee SMTP message using the header's server settings. The message is
    ''' sent only when sending with empty data is enabled or master data exists. When both flags are
    ''' false, nothing is sent, yet the header still receives the merged subject and body at the
    ''' end.
    ''' </summary>
    Private Sub DoReport_SendEmail_Using_BasicAuth(ByVal paramEnableEmailSendWithEmptyData As Boolean, ByVal paramIsRptMaster_MasterData_RecordExists As Boolean)
        Dim sSmtpServerAddress As String = EmailHeader.OutgoingMailServerSMTP
        Dim sMailServerLoginUserName As String = EmailHeader.LoginUserName
        Dim sMailServerLoginPassword As String = EmailHeader.LoginPassword_Decrypted
        Dim iOutgoingMailServerPort As Integer = EmailHeader.OutgoingMailServerPort
        Dim iTimeoutSeconds As Integer = EmailHeader.MailServerTimeout_Seconds
        Dim bEnableAuthentication As Boolean = EmailHeader.EnableAuthentication
        Dim bEnableSSL As Boolean = EmailHeader.EnableSSL

        Dim smtp As New MailBee.SmtpMail.Smtp
        Dim oServer As MailBee.SmtpMail.SmtpServer

        ' With authentication, the server is added together with the login credentials and the
        ' port is set afterwards. Without it, the server is added with the port overload.
        If bEnableAuthentication Then
            oServer = smtp.SmtpServers.Add(sSmtpServerAddress, sMailServerLoginUserName, sMailServerLoginPassword)
            oServer.Port = iOutgoingMailServerPort
        Else
            oServer = smtp.SmtpServers.Add(sSmtpServerAddress, iOutgoingMailServerPort, 1)
        End If

        ' The timeout value comes from the header's MailServerTimeout_Seconds.
        oServer.Timeout = iTimeoutSeconds
        If bEnableSSL Then
            ' With StartTls, the connection opens in plain text on the configured port and
            ' upgrades to TLS before login and sending.
            oServer.SslMode = MailBee.Security.SslStartupMode.UseStartTls
        End If

        ' These MailBee connection, pause, per-session and thread settings are fixed values shared
        ' by all three send paths, whatever the header says.
        oServer.MaxConnectionCount = -1
        oServer.PauseInterval = 1000
        oServer.MaxSendPerSessionCount = 50
        smtp.MaxThreadCount = 20

        Dim IsMessageBodyAlreadyHasAttachment As Boolean = False
        Dim sExistingAttachmentFileNameFullName As String = String.Empty
        ' The From header is built as "CompanyEmailName <CompanyEmailAddress>", so recipients see
        ' the company display name.
        smtp.From.AsString = String.Format("{0} <{1}>", EmailHeader.CompanyEmailName, EmailHeader.CompanyEmailAddress)

        Dim sEmailSubject As String = ""
        Dim sEmailMessageBodyMode As String = ""
        Dim sEmailMessageBodyPlainText As String = ""
        Dim sEmailMessageBodyHTML As String = ""

        ' The subject and plain-text body are merged before the mode is checked, so both are ready
        ' whichever body mode is used.
        sEmailSubject = DoReportMailMergeData(EmailHeader.EmailSubject)
        sEmailMessageBodyMode = EmailHeader.EmailMessageBodyMode
        sEmailMessageBodyPlainText = DoReportMailMergeData(EmailHeader.EmailMessageBodyPlainText)
        sEmailMessageBodyHTML = String.Empty
        Try
            'SET EMAIL RECIPIENT START
            Dim sbAllRecipientList As New System.Text.StringBuilder

            'STEP 1. ADD EMAIL_TO
            If EmailHeader.Email_TO_Formatted <> String.Empty Then
                sbAllRecipientList.Append(EmailHeader.Email_TO_Formatted)
            End If

            'STEP 2. ADD EMAIL RECIPIENT
            If FEmailRecipients.Count > 0 Then
                ' Joins recipients with ", " and uses the counter to avoid a trailing separator.
                ' For example, Email_TO "a@x" plus recipients Ann (b@y) and Bob (c@y) gives "a@x,
                ' Ann <b@y>, Bob <c@y>". With no Email_TO, the leading separator is skipped.
                Dim iCounter As Integer = 1
                If sbAllRecipientList.Length > 0 Then sbAllRecipientList.Append(", ")
                For Each drEmailRecipient As SmartEmailScheduleRecipient In FEmailRecipients
                    sbAllRecipientList.Append(drEmailRecipient.EmailWithName)
                    If iCounter < FEmailRecipients.Count Then sbAllRecipientList.Append(", ")
                    iCounter += 1
                Next
            End If

            ' Stored on the header so the HTML MailMessage below and any later reader see the same
            ' combined To list.
            EmailHeader.Email_TO_FullList_Formatted = sbAllRecipientList.ToString

            smtp.Message.To.AsString = EmailHeader.Email_TO_FullList_Formatted
            smtp.Message.Cc.AsString = EmailHeader.Email_CC_Formatted
            smtp.Message.Bcc.AsString = EmailHeader.Email_BCC_Formatted
            'SET EMAIL RECIPIENT END

            smtp.Message.Subject = sEmailSubject
            ' The mode is compared as text against the enum member names. HTML mode is the only
            ' one that produces an HTML body and inline images.
            If sEmailMessageBodyMode = SystemEmailMessageBodyMode.PLAIN.ToString Then
                smtp.Message.BodyPlainText = sEmailMessageBodyPlainText
            ElseIf sEmailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then
                '2025-12-27
                'ME.EmailMessageBodyHTML will be changed to <img src=cid: email.ImageName> after converted from Plain HTML to MailMessage
                Dim smtp_htmlmsg As System.Net.Mail.MailMessage = New System.Net.Mail.MailMessage(EmailHeader.CompanyEmailAddress, EmailHeader.Email_TO_FullList_Formatted) 'SUPPORT HTML
                ' The stored HTML is loaded into a rich-edit document control. The exporter then
                ' converts it into a MailMessage, producing an HTML body whose images reference
                ' cid content IDs plus a matching list of embedded attachments. The merge runs on
                ' the exported HTML, so placeholders are replaced in the final body.
                smtp_htmlmsg.Subject = sEmailSubject

                Dim oSmartAccDocumentNote As New SmartAccDocumentNote
                oSmartAccDocumentNote.txtDocumentNote.HtmlText = EmailHeader.EmailMessageBodyHTML

                Dim smtpMailMsgExporter As SmartRichEditMailMessageExporter
                smtpMailMsgExporter = New SmartRichEditMailMessageExporter(oSmartAccDocumentNote.txtDocumentNote, smtp_htmlmsg)
                smtpMailMsgExporter.Export()
                sEmailMessageBodyHTML = DoReportMailMergeData(smtpMailMsgExporter.HtmlBody)

                smtp.Message.BodyHtmlText = sEmailMessageBodyHTML

                If Not IsMessageBodyAlreadyHasAttachment Then
                    For Each iAttach As SmartAttachementInfo In smtpMailMsgExporter.EmbeddedAttachments
                        Dim headers As MailBee.Mime.HeaderCollection = New MailBee.Mime.HeaderCollection
                        headers.Add(iAttach.MimeType, iAttach.MimeType)
                        Dim att As MailBee.Mime.NewAttachmentOptions
                        ' Each embedded image is added with its ContentId as both its name and its
                        ' content ID, so the cid references in the HTML body resolve to the
                        ' attached images.
                        smtp.Message.Attachments.Add(iAttach.Stream, iAttach.ContentId, iAttach.ContentId, iAttach.MimeType, headers, att)
                        IsMessageBodyAlreadyHasAttachment = True
                    Next
                End If
            Else
                ' Any mode other than PLAIN or HTML is sent with the merged plain-text body.
                smtp.Message.BodyPlainText = sEmailMessageBodyPlainText
            End If

            If sExistingAttachmentFileNameFullName <> String.Empty Then
                If smtp.Message.Attachments(sExistingAttachmentFileNameFullName) IsNot Nothing Then smtp.Message.Attachments.Remove(sExistingAttachmentFileNameFullName)
            End If

            sExistingAttachmentFileNameFullName = IO.Path.GetFileName(EmailHeader.FileNameAttachment_FullName)
            ' Attaches the file exported by DoReport_Build using its full path, so DoReport_Build
            ' must already have run and the file must still exist on disk.
            smtp.Message.Attachments.Add(EmailHeader.FileNameAttachment_FullName)

            ' The message is sent when sending with empty data is allowed. Otherwise it is sent
            ' only when master data records exist.
            If paramEnableEmailSendWithEmptyData Then
                smtp.Send()
            ElseIf paramIsRptMaster_MasterData_RecordExists Then
                smtp.Send()
            End If

            'UPDATE HEADER
            EmailHeader.EmailSubject = sEmailSubject
            ' The header now holds the merged text. Calling a send method again merges this text a
            ' second time, which changes nothing because the placeholders have already been
            ' replaced.
            EmailHeader.EmailMessageBodyPlainText = sEmailMessageBodyPlainText
            EmailHeader.EmailMessageBodyHTML = sEmailMessageBodyHTML '2025-12-27

        Catch ex As MailBee.SmtpMail.MailBeeSmtpNegativeResponseException
            ' Both the MailBee negative-response error and any other error are rethrown as a plain
            ' Exception carrying only the message.
            Throw New Exception(ex.Message)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces every character in the class with "_". The class covers backslash, ~ # % &amp; * {
    ''' } / : &lt; &gt; ? |, double quotes and "-". Spaces, dots and letters are kept. For example,
    ''' "P&amp;L ~ Q1" becomes "P_L _ Q1".
    ''' </summary>
    Private Function DoFileNameAutoCorrection(paramFileName As String) As String
        Dim sResult As String = String.Empty
        Dim prohibitPattern As String = "[\\~#%&*{}/:<>?|\""" + ControlChars.Quote + "-]"
        Dim Replacement As String = "_"
        Dim sourceStr As String = paramFileName

        Dim r As New System.Text.RegularExpressions.Regex(prohibitPattern)
        sResult = r.Replace(sourceStr, Replacement)
        Return sResult
    End Function

    ''' <summary>
    ''' Replaces five case-sensitive placeholders. The title and dates come from the header fields
    ''' set in the constructor, not from the ReportParams table, and dates use the yyyy-MM-dd
    ''' format. {Report_Date_Today} uses the local date at merge time.
    ''' </summary>
    Private Function DoReportMailMergeData(ByVal paramContent As String) As String
        Dim sContent As String = paramContent
        Dim sMergeName As String = "{Report_Title}"
        Dim sMergeDateFrom As String = "{Report_DateFrom}"
        Dim sMergeDateTo As String = "{Report_DateTo}"
        Dim sMergeAsAtDate As String = "{Report_AsAtDate}"
        Dim sTodayDate As String = "{Report_Date_Today}"

        ' Example: with ReportTitle "Aging", the text "{Report_Title} attached" becomes "Aging
        ' attached". A placeholder written in different case, such as "{report_title}", is left
        ' unchanged.
        Dim sResult As String = sContent.Replace(sMergeName, EmailHeader.ReportTitle).Replace(sMergeDateFrom, EmailHeader.Report_DateFrom.ToString("yyyy-MM-dd")).Replace(sMergeDateTo, EmailHeader.Report_DateTo.ToString("yyyy-MM-dd")).Replace(sMergeAsAtDate, EmailHeader.Report_AsAtDate.ToString("yyyy-MM-dd")).Replace(sTodayDate, Today.ToString("yyyy-MM-dd"))

        Return sResult
    End Function
#End Region

    ' ========================================================================
    ' METHOD 1a: Send email by authentication method (ASYNC)
    ' ========================================================================
    ''' <summary>
    ''' Async version - SMTP.SEND
    ''' Send email using the company's configured authentication method with async/await
    ''' </summary>
    Public Async Function DoReport_SendEmail_Async(ByVal paramEnableEmailSendWithEmptyData As Boolean, ByVal paramIsRptMaster_MasterData_RecordExists As Boolean) As Threading.Tasks.Task
        ' Uses the same dispatch as DoReport_SendEmail, but the service-API path is awaited
        ' instead of blocked on. The Basic and OAuth2 paths still run synchronously before the
        ' returned task completes. Any failure is rewrapped as an Exception that surfaces when the
        ' task is awaited.
        Try
            If EmailHeader.MyCompanyEmailSetting.AuthMethod.Equals("Basic") Then
                DoReport_SendEmail_Using_BasicAuth(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists)

            ElseIf EmailHeader.MyCompanyEmailSetting.AuthMethod.Equals("OAuth2") Then
                DoReport_SendEmail_Using_OAuth2(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists)

            ElseIf EmailHeader.MyCompanyEmailSetting.AuthMethod.Equals("ServiceApi") Then
                Await DoReport_SendEmail_Using_ServiceApi(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists)
            Else
                ' Default to BASIC AUTH IF METHOD NOT DEFINED
                DoReport_SendEmail_Using_BasicAuth(paramEnableEmailSendWithEmptyData, paramIsRptMaster_MasterData_RecordExists)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ' ========================================================================
    ' METHOD 2: OAuth2 Authentication using Microsoft Office 365 SMTP
    ' ========================================================================
    ''' <summary>
    ''' SMTP.SEND.XAUTH2
    ''' Send email using OAuth 2.0 authentication (Modern OAuth - Xoauth2), waiting for the send
    ''' to finish
    ''' </summary>
    Private Sub DoReport_SendEmail_Using_OAuth2(ByVal paramEnableEmailSendWithEmptyData As Boolean, ByVal paramIsRptMaster_MasterData_RecordExists As Boolean)
        ' Composes the same MailBee message as the basic path, with the same recipients, body,
        ' inline images and file attachment. Delivery does not go through smtp.Send. Instead the
        ' message is passed to SmartEmailManager.SendEmailAsync together with the company's OAuth
        ' client and token.
        Try
            ' Send email to MailBee.NET SMTP client (for bulk sending and preparation)
            Dim sSmtpServerAddress As String = EmailHeader.OutgoingMailServerSMTP
            Dim sMailServerLoginUserName As String = EmailHeader.LoginUserName
            Dim sMailServerLoginPassword As String = EmailHeader.LoginPassword_Decrypted
            Dim iOutgoingMailServerPort As Integer = EmailHeader.OutgoingMailServerPort
            Dim iTimeoutSeconds As Integer = EmailHeader.MailServerTimeout_Seconds
            Dim bEnableAuthentication As Boolean = EmailHeader.EnableAuthentication
            Dim bEnableSSL As Boolean = EmailHeader.EnableSSL

            Dim smtp As New MailBee.SmtpMail.Smtp
            Dim oServer As MailBee.SmtpMail.SmtpServer
            If bEnableAuthentication Then
                oServer = smtp.SmtpServers.Add(sSmtpServerAddress, sMailServerLoginUserName, sMailServerLoginPassword)
                oServer.Port = iOutgoingMailServerPort
            Else
                oServer = smtp.SmtpServers.Add(sSmtpServerAddress, iOutgoingMailServerPort, 1)
            End If

            oServer.Timeout = iTimeoutSeconds

            If bEnableSSL Then
                oServer.SslMode = MailBee.Security.SslStartupMode.UseStartTls
            End If

            oServer.MaxConnectionCount = -1
            oServer.PauseInterval = 1000
            oServer.MaxSendPerSessionCount = 50
            smtp.MaxThreadCount = 20

            Dim IsMessageBodyAlreadyHasAttachment As Boolean = False
            Dim sExistingAttachmentFileNameFullName As String = String.Empty
            Dim sFromAddress As String = EmailHeader.CompanyEmailAddress

            ' Unlike the basic path, From is the bare company address with no display name. The
            ' same address goes into the queue object's FromAddress.
            smtp.From.AsString = sFromAddress

            Dim sEmailSubject As String = ""
            Dim sEmailMessageBodyMode As String = ""
            Dim sEmailMessageBodyPlainText As String = ""
            Dim sEmailMessageBodyHTML As String = ""

            sEmailSubject = DoReportMailMergeData(EmailHeader.EmailSubject)
            sEmailMessageBodyMode = EmailHeader.EmailMessageBodyMode
            sEmailMessageBodyPlainText = DoReportMailMergeData(EmailHeader.EmailMessageBodyPlainText)
            sEmailMessageBodyHTML = String.Empty
            ' The inner Try turns an unsuccessful send status into an exception. Because the
            ' header update comes after this block, a failed send leaves the header subject and
            ' body unchanged.
            Try
                'SET EMAIL RECIPIENT START
                Dim sbAllRecipientList As New System.Text.StringBuilder

                'STEP 1. ADD EMAIL_TO
                If EmailHeader.Email_TO_Formatted <> String.Empty Then
                    sbAllRecipientList.Append(EmailHeader.Email_TO_Formatted)
                End If

                'STEP 2. ADD EMAIL RECIPIENT
                If FEmailRecipients.Count > 0 Then
                    Dim iCounter As Integer = 1
                    If sbAllRecipientList.Length > 0 Then sbAllRecipientList.Append(", ")
                    For Each drEmailRecipient As SmartEmailScheduleRecipient In FEmailRecipients
                        sbAllRecipientList.Append(drEmailRecipient.EmailWithName)
                        If iCounter < FEmailRecipients.Count Then sbAllRecipientList.Append(", ")
                        iCounter += 1
                    Next
                End If

                EmailHeader.Email_TO_FullList_Formatted = sbAllRecipientList.ToString

                smtp.Message.To.AsString = EmailHeader.Email_TO_FullList_Formatted
                smtp.Message.Cc.AsString = EmailHeader.Email_CC_Formatted
                smtp.Message.Bcc.AsString = EmailHeader.Email_BCC_Formatted
                'SET EMAIL RECIPIENT END

                smtp.Message.Subject = sEmailSubject
                If sEmailMessageBodyMode = SystemEmailMessageBodyMode.PLAIN.ToString Then
                    smtp.Message.BodyPlainText = sEmailMessageBodyPlainText
                ElseIf sEmailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then
                    '2025-12-27
                    'ME.EmailMessageBodyHTML will be changed to <img src=cid: email.ImageName> after converted from Plain HTML to MailMessage
                    Dim smtp_htmlmsg As System.Net.Mail.MailMessage = New System.Net.Mail.MailMessage(EmailHeader.CompanyEmailAddress, EmailHeader.Email_TO_FullList_Formatted) 'SUPPORT HTML
                    smtp_htmlmsg.Subject = sEmailSubject

                    Dim oSmartAccDocumentNote As New SmartAccDocumentNote
                    oSmartAccDocumentNote.txtDocumentNote.HtmlText = EmailHeader.EmailMessageBodyHTML

                    Dim smtpMailMsgExporter As SmartRichEditMailMessageExporter
                    smtpMailMsgExporter = New SmartRichEditMailMessageExporter(oSmartAccDocumentNote.txtDocumentNote, smtp_htmlmsg)
                    smtpMailMsgExporter.Export()
                    sEmailMessageBodyHTML = DoReportMailMergeData(smtpMailMsgExporter.HtmlBody)

                    smtp.Message.BodyHtmlText = sEmailMessageBodyHTML

                    If Not IsMessageBodyAlreadyHasAttachment Then
                        For Each iAttach As SmartAttachementInfo In smtpMailMsgExporter.EmbeddedAttachments
                            Dim headers As MailBee.Mime.HeaderCollection = New MailBee.Mime.HeaderCollection
                            headers.Add(iAttach.MimeType, iAttach.MimeType)
                            Dim att As MailBee.Mime.NewAttachmentOptions
                            smtp.Message.Attachments.Add(iAttach.Stream, iAttach.ContentId, iAttach.ContentId, iAttach.MimeType, headers, att)
                            IsMessageBodyAlreadyHasAttachment = True
                        Next
                    End If
                Else
                    smtp.Message.BodyPlainText = sEmailMessageBodyPlainText
                End If

                If sExistingAttachmentFileNameFullName <> String.Empty Then
                    If smtp.Message.Attachments(sExistingAttachmentFileNameFullName) IsNot Nothing Then smtp.Message.Attachments.Remove(sExistingAttachmentFileNameFullName)
                End If

                sExistingAttachmentFileNameFullName = IO.Path.GetFileName(EmailHeader.FileNameAttachment_FullName)

                ' This MailBee message, including this file, travels to SmartEmailManager as
                ' MyMailMessage below.
                smtp.Message.Attachments.Add(EmailHeader.FileNameAttachment_FullName)

                '2026-02-20 : ADD OAUTH2 SUPPORT
                Dim VALIDATE_SENDEMAIL_SMARTACC_CONDITION As Boolean
                Dim EMAIL_QUEUE_OBJECT As SmartEmailManager.SmartEmailMessage
                ' Applies the same send rule as the basic path. Sending happens when empty data is
                ' allowed, or otherwise only when master data records exist.
                VALIDATE_SENDEMAIL_SMARTACC_CONDITION = paramEnableEmailSendWithEmptyData

                Dim oSmartEmailManager As New SmartEmailManager
                EMAIL_QUEUE_OBJECT = New SmartEmailManager.SmartEmailMessage
                With EMAIL_QUEUE_OBJECT
                    ' The address arrays are split on commas from the formatted strings and are
                    ' not trimmed here. For example, "a@x, Ann <b@y>" becomes "a@x" and " Ann
                    ' <b@y>".
                    .FromAddress = sFromAddress
                    ' ADD TO ADDRESS TO BE EMAIL TOS - Nothing RAISE ERROR, Array can NOT be ZERO ELEMENT
                    .ToAddresses = EmailHeader.Email_TO_FullList_Formatted.Split(",")

                    .Subject = sEmailSubject
                    If sEmailMessageBodyMode = SystemEmailMessageBodyMode.PLAIN.ToString Then
                        .Body = sEmailMessageBodyPlainText
                        .IsHtml = False
                    ElseIf sEmailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then
                        .Body = sEmailMessageBodyHTML
                        .IsHtml = True
                    Else
                        .Body = sEmailMessageBodyPlainText
                        .IsHtml = False
                    End If

                    ' Splitting an empty CC or BCC string gives a one-element array holding an
                    ' empty string, never an empty array.
                    .CcAddresses = EmailHeader.Email_CC_Formatted.Split(",")

                    .BccAddresses = EmailHeader.Email_BCC_Formatted.Split(",")

                    ' Carries the fully composed MailBee message, including inline images and the
                    ' report file, alongside the separate body, subject and address fields.
                    .MyMailMessage = smtp.Message
                End With

                ' Passed in as the telemetry callback. Its body is empty, so telemetry events are
                ' ignored here.
                Dim TELEMETRY_SUBROUTINE As Action(Of SmartEmailManager.TelemetryEvent) = Sub(ByVal t As SmartEmailManager.TelemetryEvent)
                                                                                          End Sub

                ' Declared As Object, so Success and ErrorMessage are read through late binding.
                ' It stays Nothing when no send happens, and the status check below is then
                ' skipped.
                Dim SEND_STATUS As Object = Nothing

                If VALIDATE_SENDEMAIL_SMARTACC_CONDITION Then
                    ' Task.Run starts the async send on the thread pool, and
                    ' GetAwaiter().GetResult blocks this method until the send finishes.
                    SEND_STATUS = Task.Run(Function() oSmartEmailManager.SendEmailAsync(EmailHeader.MyCompanyEmailSetting.MyAcEmailOAuthClient,
                                        EmailHeader.MyCompanyEmailSetting.MyAcEmailOAuthToken,
                                        EMAIL_QUEUE_OBJECT,
                                        "common",
                                        "offline_access https://outlook.office.com/SMTP.Send",
                                        Nothing,
                                        Nothing,
                                        Nothing,
                                         3, 500, TELEMETRY_SUBROUTINE, _dbConnection)).GetAwaiter().GetResult()
                Else
                    If paramIsRptMaster_MasterData_RecordExists Then
                        SEND_STATUS = Task.Run(Function() oSmartEmailManager.SendEmailAsync(EmailHeader.MyCompanyEmailSetting.MyAcEmailOAuthClient,
                                        EmailHeader.MyCompanyEmailSetting.MyAcEmailOAuthToken,
                                        EMAIL_QUEUE_OBJECT,
                                        "common",
                                        "offline_access https://outlook.office.com/SMTP.Send",
                                        Nothing,
                                        Nothing,
                                        Nothing,
                                         3, 500, TELEMETRY_SUBROUTINE, _dbConnection)).GetAwaiter().GetResult()
                    End If
                End If

                ' UPDATE HEADER RECORDER
                If SEND_STATUS IsNot Nothing AndAlso Not CBool(SEND_STATUS.Success) Then
                    ' An unsuccessful status becomes an exception with the returned ErrorMessage.
                    ' The inner Catch wraps it again and the outer Catch wraps it once more,
                    ' keeping only the message text.
                    Throw New Exception(SEND_STATUS.ErrorMessage)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

            ' Reached only when no exception occurred, either because the send succeeded or
            ' because nothing was sent.
            EmailHeader.EmailSubject = sEmailSubject
            EmailHeader.EmailMessageBodyPlainText = sEmailMessageBodyPlainText
            EmailHeader.EmailMessageBodyHTML = sEmailMessageBodyHTML '2025-12-27


        Catch ex As MailBee.SmtpMail.MailBeeSmtpNegativeResponseException
            Throw New Exception(ex.Message)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ' ========================================================================
    ' METHOD 3: Service API (RESTful) Authentication
    ' ========================================================================

    ''' <summary>
    ''' SMTP.SEND.SERVICE. The send is waited for, so the returned task is already complete.
    ''' Send email using RESTful Service API (OAuth2 via API service, Direct invocation)
    ''' ServiceApi: External API service handles authentication & SMTP relay
    ''' Pattern: Acount send email to ServiceApi, ServiceApi relay to Microsoft.Graph
    ''' </summary>
    Private Async Function DoReport_SendEmail_Using_ServiceApi(ByVal paramEnableEmailSendWithEmptyData As Boolean, ByVal paramIsRptMaster_MasterData_RecordExists As Boolean) As Threading.Tasks.Task
        ' Relays the message through SmartEmailManager.SendEmailViaServiceAsync using the
        ' company's service client. A MailBee message is still composed, but this path builds its
        ' own message object with trimmed address arrays, an inline-image list and attachment file
        ' paths.
        Try
            ' ---- MailBee message composition (same as Basic Auth) ----
            Dim sSmtpServerAddress As String = EmailHeader.OutgoingMailServerSMTP
            Dim sMailServerLoginUserName As String = EmailHeader.LoginUserName
            Dim sMailServerLoginPassword As String = EmailHeader.LoginPassword_Decrypted
            Dim iOutgoingMailServerPort As Integer = EmailHeader.OutgoingMailServerPort
            Dim iTimeoutSeconds As Integer = EmailHeader.MailServerTimeout_Seconds
            Dim bEnableAuthentication As Boolean = EmailHeader.EnableAuthentication
            Dim bEnableSSL As Boolean = EmailHeader.EnableSSL

            Dim smtp As New MailBee.SmtpMail.Smtp
            Dim oServer As MailBee.SmtpMail.SmtpServer
            If bEnableAuthentication Then
                oServer = smtp.SmtpServers.Add(sSmtpServerAddress, sMailServerLoginUserName, sMailServerLoginPassword)
                oServer.Port = iOutgoingMailServerPort
            Else
                oServer = smtp.SmtpServers.Add(sSmtpServerAddress, iOutgoingMailServerPort, 1)
            End If
            oServer.Timeout = iTimeoutSeconds
            If bEnableSSL Then
                oServer.SslMode = MailBee.Security.SslStartupMode.UseStartTls
            End If
            oServer.MaxConnectionCount = -1
            oServer.PauseInterval = 1000
            oServer.MaxSendPerSessionCount = 50
            smtp.MaxThreadCount = 20

            Dim IsMessageBodyAlreadyHasAttachment As Boolean = False
            Dim sExistingAttachmentFileNameFullName As String = String.Empty
            Dim sFromAddress As String = EmailHeader.CompanyEmailAddress

            smtp.From.AsString = sFromAddress


            Dim sEmailSubject As String = DoReportMailMergeData(EmailHeader.EmailSubject)
            Dim sEmailMessageBodyMode As String = EmailHeader.EmailMessageBodyMode
            Dim sEmailMessageBodyPlainText As String = DoReportMailMergeData(EmailHeader.EmailMessageBodyPlainText)
            Dim sEmailMessageBodyHTML As String = String.Empty
            Try
                Dim sbAllRecipientList As New System.Text.StringBuilder
                If EmailHeader.Email_TO_Formatted <> String.Empty Then
                    sbAllRecipientList.Append(EmailHeader.Email_TO_Formatted)
                End If
                If FEmailRecipients.Count > 0 Then
                    Dim iCounter As Integer = 1
                    If sbAllRecipientList.Length > 0 Then sbAllRecipientList.Append(", ")
                    For Each drEmailRecipient As SmartEmailScheduleRecipient In FEmailRecipients
                        ' Unlike the other two paths, recipients are added by their raw Email
                        ' value with no display name.
                        sbAllRecipientList.Append(drEmailRecipient.Email)
                        If iCounter < FEmailRecipients.Count Then sbAllRecipientList.Append(", ")
                        iCounter += 1
                    Next
                End If

                EmailHeader.Email_TO_FullList_Formatted = sbAllRecipientList.ToString

                smtp.Message.To.AsString = EmailHeader.Email_TO_FullList_Formatted
                smtp.Message.Cc.AsString = EmailHeader.Email_CC_Formatted
                smtp.Message.Bcc.AsString = EmailHeader.Email_BCC_Formatted


                smtp.Message.Subject = sEmailSubject

                Dim aTO() As String = EmailHeader.Email_TO_FullList_Formatted.Split(",")
                Dim aCC() As String = EmailHeader.Email_CC_Formatted.Split(",")
                Dim aBCC() As String = EmailHeader.Email_BCC_Formatted.Split(",")

                ' Each piece is trimmed and empty pieces are dropped. For example, "a@x, , b@y"
                ' gives ["a@x", "b@y"], and an empty CC string gives an empty array.
                Dim sToAddresses As String() = aTO.Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToArray
                Dim sCcAddresses As String() = aCC.Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToArray
                Dim sBccAddresses As String() = aBCC.Select(Function(s) s.Trim()).Where(Function(s) s.Length > 0).ToArray

                ' CC and BCC are set to Nothing rather than an empty array when no addresses
                ' remain after trimming.
                Dim oSmartEmailMessage As New SmartEmailManager.SmartEmailMessage With {
                                                .FromAddress = sFromAddress,
                                                .ToAddresses = sToAddresses,
                                                .CcAddresses = If(sCcAddresses.Length > 0, sCcAddresses, Nothing),
                                                .BccAddresses = If(sBccAddresses.Length > 0, sBccAddresses, Nothing),
                                                .Subject = sEmailSubject
                                            }

                ' HTML mode first builds the merged HTML body and turns the exporter's embedded
                ' images into SmartEmailAttachment entries through
                ' ExportInlineImagesToSmartAttachments. The mode check that follows sets Body and
                ' IsHtml for every mode, and for HTML it assigns the same values again.
                If sEmailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then
                    Dim oSmartAccDocumentNote As New SmartAccDocumentNote
                    oSmartAccDocumentNote.txtDocumentNote.HtmlText = EmailHeader.EmailMessageBodyHTML

                    Dim smtp_htmlmsg As System.Net.Mail.MailMessage = New System.Net.Mail.MailMessage(EmailHeader.CompanyEmailAddress, EmailHeader.Email_TO_FullList_Formatted)

                    Dim smtpMailMsgExporter As New SmartRichEditMailMessageExporter(oSmartAccDocumentNote.txtDocumentNote, smtp_htmlmsg)
                    smtpMailMsgExporter.Export()
                    sEmailMessageBodyHTML = DoReportMailMergeData(smtpMailMsgExporter.HtmlBody)
                    Dim sEmailInlineImages As List(Of SmartEmailAttachment) = SmartEmailManager.ExportInlineImagesToSmartAttachments(smtpMailMsgExporter.EmbeddedAttachments)

                    oSmartEmailMessage.Body = sEmailMessageBodyHTML
                    oSmartEmailMessage.IsHtml = True
                    oSmartEmailMessage.Attachments = sEmailInlineImages
                End If

                If sEmailMessageBodyMode = SystemEmailMessageBodyMode.PLAIN.ToString Then
                    oSmartEmailMessage.Body = sEmailMessageBodyPlainText
                    oSmartEmailMessage.IsHtml = False
                ElseIf sEmailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then
                    oSmartEmailMessage.Body = sEmailMessageBodyHTML
                    oSmartEmailMessage.IsHtml = True
                Else
                    oSmartEmailMessage.Body = sEmailMessageBodyPlainText
                    oSmartEmailMessage.IsHtml = False
                End If

                If sExistingAttachmentFileNameFullName <> String.Empty Then
                    If smtp.Message.Attachments(sExistingAttachmentFileNameFullName) IsNot Nothing Then
                        smtp.Message.Attachments.Remove(sExistingAttachmentFileNameFullName)
                    End If
                End If

                sExistingAttachmentFileNameFullName = IO.Path.GetFileName(EmailHeader.FileNameAttachment_FullName)
                smtp.Message.Attachments.Add(EmailHeader.FileNameAttachment_FullName)

                Dim aAttachmentFilePaths As New List(Of String)
                ' The report file is listed only if its path is non-blank and the file exists on
                ' disk. Otherwise the message goes out with an empty file list.
                If Not String.IsNullOrWhiteSpace(EmailHeader.FileNameAttachment_FullName) AndAlso IO.File.Exists(EmailHeader.FileNameAttachment_FullName) Then
                    aAttachmentFilePaths.Add(EmailHeader.FileNameAttachment_FullName)
                End If
                oSmartEmailMessage.AttachmentFilePaths = aAttachmentFilePaths

                Dim VALIDATE_SENDEMAIL_SMARTACC_CONDITION As Boolean
                Dim EMAIL_QUEUE_OBJECT As SmartEmailManager.SmartEmailMessage
                VALIDATE_SENDEMAIL_SMARTACC_CONDITION = paramEnableEmailSendWithEmptyData

                Dim oSmartEmailManager As New SmartEmailManager
                EMAIL_QUEUE_OBJECT = oSmartEmailMessage
                Dim TELEMETRY_SUBROUTINE As Action(Of SmartEmailManager.TelemetryEvent) = Sub(ByVal t As SmartEmailManager.TelemetryEvent)
                                                                                           End Sub

                Dim SEND_STATUS As Object = Nothing
                ' Applies the same send rule as the other paths. Sending happens when empty data
                ' is allowed, or otherwise only when master data records exist.
                If VALIDATE_SENDEMAIL_SMARTACC_CONDITION Then
                    SEND_STATUS = Task.Run(Function() oSmartEmailManager.SendEmailViaServiceAsync(EmailHeader.MyCompanyEmailSetting.MyAcEmailServiceClient,
                        EMAIL_QUEUE_OBJECT, Nothing, 3, 500, TELEMETRY_SUBROUTINE, _dbConnection)).GetAwaiter().GetResult()
                Else
                    If paramIsRptMaster_MasterData_RecordExists Then
                        SEND_STATUS = Task.Run(Function() oSmartEmailManager.SendEmailViaServiceAsync(EmailHeader.MyCompanyEmailSetting.MyAcEmailServiceClient,
                        EMAIL_QUEUE_OBJECT, Nothing, 3, 500, TELEMETRY_SUBROUTINE, _dbConnection)).GetAwaiter().GetResult()
                    End If
                End If

                ' UPDATE HEADER RECORDER
                If SEND_STATUS IsNot Nothing AndAlso Not CBool(SEND_STATUS.Success) Then
                    ' A failed service status is rethrown with its ErrorMessage. It is then
                    ' rewrapped by both Catch blocks, and the header update below is skipped.
                    Throw New Exception(SEND_STATUS.ErrorMessage)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try


            ' The merged subject and bodies are written back to the header only when no exception
            ' was raised above.
            EmailHeader.EmailSubject = sEmailSubject
            EmailHeader.EmailMessageBodyPlainText = sEmailMessageBodyPlainText
            EmailHeader.EmailMessageBodyHTML = sEmailMessageBodyHTML

        Catch ex As MailBee.SmtpMail.MailBeeSmtpNegativeResponseException
            Throw New Exception(ex.Message)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class

''' <summary>
''' One schedule recipient row as loaded by DoAddEmailRecipients. The send paths read Email or
''' EmailWithName from it.
''' </summary>
Public Class SmartEmailScheduleRecipient


    Public Property AcEmailScheduleMID As String
    Public Property AcEmailScheduleRecipient_ItemNo As Integer
    Public Property AcEmailRecipientD_ItemNo As Integer
    Public Property AcEmailRecipientMID As String
    Public Property AcEmailRecipientID As String
    Public Property AcEmailRecipientName As String
    ''' <summary>
    ''' May hold several addresses separated by semicolons, which EmailWithName expands into
    ''' separate entries.
    ''' </summary>
    Public Property Email As String
    Public Property AcCompanyID As String
    ''' <summary>
    ''' Each semicolon-separated address in Email gets its own name entry, comma-separated. Example:
    ''' "b@y;c@y" becomes "Ann &lt;b@y&gt;, Ann &lt;c@y&gt;".
    ''' </summary>
    Public ReadOnly Property EmailWithName As String
        Get
            Dim lstAddresses As New List(Of String)
            ' Each non-blank, trimmed piece becomes its own "Name <address>" entry, all sharing
            ' the one AcEmailRecipientName.
            For Each sAddress As String In Email.Split(";"c)
                If sAddress.Trim <> String.Empty Then
                    lstAddresses.Add(String.Format("{0} <{1}>", AcEmailRecipientName, sAddress.Trim))
                End If
            Next
            ' When no non-blank piece exists, the raw Email is used as it stands. For example, an
            ' empty Email with name "Ann" gives "Ann <>".
            If lstAddresses.Count = 0 Then Return String.Format("{0} <{1}>", AcEmailRecipientName, Email)
            Return String.Join(", ", lstAddresses)
        End Get
    End Property

End Class

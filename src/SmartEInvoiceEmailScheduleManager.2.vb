' Builds and sends one scheduled e-invoice email. The constructor copies a schedule header row
' into a header object and prepares an empty DataSet and report. The caller then adds data-source
' rows and registers DataTables into that DataSet, with ReportParams taken from a compressed
' payload in the data sources. DoReport_Build renders a stored, compressed report layout to a PDF
' in a per-batch folder and records the file's path and bytes on the header. DoReport_SendEmail
' then mail-merges the subject and body, attaches that PDF and sends it through MailBee SMTP, so
' it must run after the build. The shared helpers read report query settings from SQL Server and
' append rows to a caller's data-source table.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports FlexCel.Core
Imports FlexCel.Report
Imports DevExpress.SpreadsheetSource.Model
Imports System.Net.Mail
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Export
Imports MailBee
Imports MailBee.SmtpMail
Imports MailBee.Imap

Public Class SmartEInvoiceEmailScheduleManager

#Region "Shared Property"
    Public Enum SystemEmailProcessMethod
        MANUAL = 1
        AUTO = 2
    End Enum

    Public Enum SystemEmailProcessStatus
        [NEW] = 1
        DRAFT = 2
        SCHEDULED = 3
        READY = 4
        PENDING = 5
        SUCCESS = 6
        FAILED = 7
        ABORT = 8
    End Enum

    ''' <summary>
    ''' DoReport_SendEmail compares the header's EmailMessageBodyMode text with these member names
    ''' through ToString, so the stored value must be exactly "PLAIN" or "HTML" to select a mode.
    ''' </summary>
    Public Enum SystemEmailMessageBodyMode
        PLAIN = 1
        HTML = 2
    End Enum
#End Region
#Region "Class Property"
    ''' <summary>
    ''' Holds the schedule's settings from the constructor and also carries the build outputs
    ''' (FileBatchID, attachment names and bytes) that DoReport_SendEmail reads later.
    ''' </summary>
    Private FEmailHeader As SmartEInvoiceEmailScheduleHeader
    Public Property EmailHeader As SmartEInvoiceEmailScheduleHeader
        Get
            Return FEmailHeader
        End Get
        Set(ByVal value As SmartEInvoiceEmailScheduleHeader)
            FEmailHeader = value
        End Set
    End Property

    ''' <summary>
    ''' Filled by DoAddEmailReportDataSources and searched by DoAddReportData_ReportParams for the
    ''' entry named "ReportParams".
    ''' </summary>
    Private FEmailReportDataSources As List(Of SmartEInvoiceEmailScheduleReportDataSource)
    Public Property EmailReportDataSource As List(Of SmartEInvoiceEmailScheduleReportDataSource)
        Get
            Return FEmailReportDataSources
        End Get
        Set(ByVal value As List(Of SmartEInvoiceEmailScheduleReportDataSource))
            FEmailReportDataSources = value
        End Set
    End Property

    ''' <summary>
    ''' Created by DoStiReport_Init in the constructor; DoReport_Build registers data on it, loads
    ''' the layout and exports it.
    ''' </summary>
    Private FRptMaster As Stimulsoft.Report.StiReport
    Public Property RptMaster As Stimulsoft.Report.StiReport
        Get
            Return FRptMaster
        End Get
        Set(ByVal value As Stimulsoft.Report.StiReport)
            FRptMaster = value
        End Set
    End Property

    ''' <summary>
    ''' Every table passed through DoRegisterData ends up here, and DoReport_Build hands the whole
    ''' set to the report.
    ''' </summary>
    Private FdsReport As DataSet
    Public Property dsReport As DataSet
        Get
            Return FdsReport
        End Get
        Set(ByVal value As DataSet)
            FdsReport = value
        End Set
    End Property
    Private FdtReportParams As DataTable
#End Region

#Region "Class Constructor"

    ''' <summary>
    ''' Each column is read by name, so a missing column throws. Text columns holding DBNull become
    ''' empty strings through ToString, but DBNull in the date, integer or ReportFormat columns
    ''' makes the conversion throw. The DataSet and report are created first so the registration
    ''' methods can be called straight after construction.
    ''' </summary>
    Public Sub New(ByVal paramHeaderRow As DataRow)
        dsReport = New DataSet("DSReport")
        DoStiReport_Init()

        FEmailHeader = New SmartEInvoiceEmailScheduleHeader
        FEmailReportDataSources = New List(Of SmartEInvoiceEmailScheduleReportDataSource)

        With FEmailHeader
            .AcCompanyID = paramHeaderRow.Item("AcCompanyID").ToString
            .AcEInvoiceEmailScheduleMID = paramHeaderRow.Item("AcEInvoiceEmailScheduleMID").ToString
            .AcEInvoiceEmailMID = paramHeaderRow.Item("AcEInvoiceEmailMID").ToString
            .AcEInvoiceTaskMID = paramHeaderRow.Item("AcEInvoiceTaskMID").ToString
            .AcEInvoiceProjectMID = paramHeaderRow.Item("AcEInvoiceProjectMID").ToString
            .AcLocationID = paramHeaderRow.Item("AcLocationID").ToString
            .DocumentSource = paramHeaderRow.Item("DocumentSource").ToString
            .DocumentType = paramHeaderRow.Item("DocumentType").ToString
            .DocumentDate = CDate(paramHeaderRow.Item("DocumentDate"))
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
            .OutgoingMailServerPort = CInt(paramHeaderRow.Item("OutgoingMailServerPort"))
            .MailServerTimeout = CInt(paramHeaderRow.Item("MailServerTimeout"))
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
            .ItemNo = CInt(paramHeaderRow.Item("ItemNo"))
            ' The value goes through Decimal before Integer, so a fractional sequence is rounded
            ' by CInt's banker's rounding: 2.5 becomes 2 and 3.5 becomes 4.
            .ItemDisplaySeq = CInt(CDec(paramHeaderRow.Item("ItemDisplaySeq")))
            .ScheduleDate = CDate(paramHeaderRow.Item("ScheduleDate"))
            .ScheduleDateTime = CDate(paramHeaderRow.Item("ScheduleDateTime"))
            .Report_AsAtDate = CDate(paramHeaderRow.Item("Report_AsAtDate"))
            .Report_DateFrom = CDate(paramHeaderRow.Item("Report_DateFrom"))
            .Report_DateTo = CDate(paramHeaderRow.Item("Report_DateTo"))
            .ReportTitle = paramHeaderRow.Item("ReportTitle").ToString
            ' Kept compressed; DoReport_Build decompresses and deserializes it into the report
            ' layout.
            .ReportFormat = CType(paramHeaderRow.Item("ReportFormat"), Byte())
        End With
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Sets engine V2 with VB as the script language and names the report "Report" before any
    ''' layout or data is loaded.
    ''' </summary>
    Private Sub DoStiReport_Init()
        FRptMaster = New Stimulsoft.Report.StiReport

        With FRptMaster
            .EngineVersion = Stimulsoft.Report.Engine.StiEngineVersion.EngineV2
            .ScriptLanguage = Stimulsoft.Report.StiReportLanguageType.VB
            .ReportAlias = "Report"
            .ReportName = "Report"
        End With
    End Sub

    ''' <summary>
    ''' Appends one data-source object per row and never clears the list, so calling it twice with
    ''' the same table doubles the entries. Any failure is rethrown as a plain Exception that keeps
    ''' only the message.
    ''' </summary>
    Public Sub DoAddEmailReportDataSources(ByVal paramEmailReportDataSources As DataTable)
        Dim TEmailReportDataSource As SmartEInvoiceEmailScheduleReportDataSource

        Try
            For Each objRowDataTo As DataRow In paramEmailReportDataSources.Rows
                TEmailReportDataSource = New SmartEInvoiceEmailScheduleReportDataSource
                With TEmailReportDataSource
                    .AcEInvoiceEmailScheduleDReportQueryID = objRowDataTo.Item("AcEInvoiceEmailScheduleDReportQueryID").ToString
                    .AcEInvoiceEmailScheduleMID = objRowDataTo.Item("AcEInvoiceEmailScheduleMID").ToString
                    .ItemNo = CInt(objRowDataTo.Item("ItemNo"))
                    .ItemDisplaySeq = CInt(objRowDataTo.Item("ItemDisplaySeq"))
                    .Report_AsAtDate = CDate(objRowDataTo.Item("Report_AsAtDate"))
                    .Report_DateFrom = CDate(objRowDataTo.Item("Report_DateFrom"))
                    .Report_DateTo = CDate(objRowDataTo.Item("Report_DateTo"))
                    .DataSourceName = objRowDataTo.Item("DataSourceName").ToString
                    .DataSourceQuery = objRowDataTo.Item("DataSourceQuery").ToString
                    .DataSourceQueryPartialBinded = objRowDataTo.Item("DataSourceQueryPartialBinded").ToString
                    .DataSourceQueryRaw = objRowDataTo.Item("DataSourceQueryRaw").ToString
                    ' A DBNull payload leaves DataSourceObject as Nothing instead of failing the
                    ' cast.
                    If objRowDataTo.Item("DataSourceObject") IsNot DBNull.Value Then
                        .DataSourceObject = CType(objRowDataTo.Item("DataSourceObject"), Byte())
                    End If
                    .AcCompanyID = objRowDataTo.Item("AcCompanyID").ToString
                End With
                FEmailReportDataSources.Add(TEmailReportDataSource)
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the table under the given name, replacing any table already registered under that
    ''' name.
    ''' </summary>
    Public Sub DoAddReportData_CompanyProfile(ByVal paramCompany As DataTable, ByVal paramDataSourceName As String)
        DoRegisterData(paramCompany, paramDataSourceName)
    End Sub

    ''' <summary>
    ''' Same replace-by-name registration as the company profile.
    ''' </summary>
    Public Sub DoAddReportData_UserProfile(ByVal paramUser As DataTable, ByVal paramDataSourceName As String)
        DoRegisterData(paramUser, paramDataSourceName)
    End Sub

    ''' <summary>
    ''' Needs DoAddEmailReportDataSources to have run first. For each entry whose name equals
    ''' "ReportParams" (case-sensitive), the payload is decompressed, deserialized into a DataSet
    ''' and its ReportParams table is registered. If several entries match, the last one replaces
    ''' the earlier ones.
    ''' </summary>
    Public Sub DoAddReportData_ReportParams()
        Dim objSerializeReportDataset As SerializeReportDataset

        Try
            For Each objEmailReportDataSource As SmartEInvoiceEmailScheduleReportDataSource In FEmailReportDataSources
                If objEmailReportDataSource.DataSourceName.Equals("ReportParams") Then
                    objSerializeReportDataset = New SerializeReportDataset()
                    objSerializeReportDataset =
                        GenericXmlSerializer.DeserializeObject(Of SerializeReportDataset)(SmartLib.Decompress(objEmailReportDataSource.DataSourceObject))

                    ' When the payload has no ReportParams table, nothing is registered, and
                    ' DoReport_Build then fails when it reads that table's first row.
                    If objSerializeReportDataset.DsReport.Tables("ReportParams") IsNot Nothing Then
                        ' A copy is registered because the deserialized table already belongs to
                        ' that payload's DataSet, and a DataTable cannot be added to a second
                        ' DataSet.
                        DoRegisterData(objSerializeReportDataset.DsReport.Tables("ReportParams").Copy, "ReportParams")
                    End If
                End If
            Next
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' General form of the registration wrappers: the table is renamed to the data-source name and
    ''' replaces any same-named table.
    ''' </summary>
    Public Sub DoAddReportData(ByVal paramUser As DataTable, ByVal paramDataSourceName As String)
        DoRegisterData(paramUser, paramDataSourceName)
    End Sub

    ''' <summary>
    ''' Renames dt to the data-source name, then clears anything that would block the add: the
    ''' ReportMasterData table, all relations, and any table already using that name. dt itself must
    ''' not already belong to another DataSet, or Tables.Add throws.
    ''' </summary>
    Private Sub DoRegisterData(ByVal dt As DataTable, ByVal sDataTableName As String)
        Try
            dt.TableName = sDataTableName

            ' Every registration drops ReportMasterData and all relations, so a ReportMasterData
            ' table or relation set up before a later registration is lost.
            If dsReport.Tables("ReportMasterData") IsNot Nothing Then dsReport.Tables.Remove("ReportMasterData")
            dsReport.Relations.Clear()

            ' Constraints on every table are cleared before the removal, because a table still
            ' tied to a foreign-key constraint cannot be removed from the set.
            If dsReport.Tables(sDataTableName) IsNot Nothing Then
                For Each dtTable As DataTable In dsReport.Tables
                    dsReport.Tables(dtTable.TableName).Constraints.Clear()
                Next
                dsReport.Tables.Remove(sDataTableName)
            End If

            dsReport.Tables.Add(dt)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the DataSet, loads the layout from the header's compressed ReportFormat and
    ''' renders it without a progress display. It then exports a PDF named after the report title
    ''' into a new batch folder. The file is read back so the header holds its name, full path and
    ''' bytes for DoReport_SendEmail.
    ''' </summary>
    Public Sub DoReport_Build()
        Dim repFormat As SerializeStiReportFormat

        Try
            RptMaster.RegData(dsReport)
            repFormat = New SerializeStiReportFormat()
            repFormat =
                        GenericXmlSerializer.DeserializeObject(Of SerializeStiReportFormat)(SmartLib.Decompress(FEmailHeader.ReportFormat))
            RptMaster.Load(repFormat.ReportFormat)

            RptMaster.Render(False)

            Dim setting As New StiPdfExportSettings()
            ' The batch ID is the timestamp in the form yyyyMMdd_hhmmss, then an underscore and
            ' the first six characters of a new GUID. The GUID part keeps two builds started in
            ' the same second in different folders.
            Dim fileBatchID As String = String.Format("{0}_{1}", Now.ToString("yyyyMMdd_hhmmss"), Guid.NewGuid().ToString.Substring(0, 6))
            EmailHeader.FileBatchID = fileBatchID

            ' The folder is StartupPath\Email\Schedule\EInvoice\<AcObjectID>\<FileBatchID>, so
            ' each build writes into its own folder and same-titled PDFs do not overwrite each
            ' other.
            Dim filePath As String = String.Format("{0}\Email\Schedule\EInvoice\{1}\{2}", Application.StartupPath, EmailHeader.AcObjectID, EmailHeader.FileBatchID)
            Dim fileExtension As String = ".pdf"
            Dim fileName As String = String.Empty
            Dim reportTitle As String = EmailHeader.ReportTitle
            Dim reportFormatID As String = EmailHeader.AcReportFormatID
            ' Requires ReportParams to be registered with at least one row; otherwise the indexer
            ' throws and the error is rethrown with its message only.
            Dim dataRow As DataRow = dsReport.Tables("ReportParams").Rows(0)
            Dim dateFrom As Date = Nothing
            Dim dateTo As Date = Nothing
            Dim asAtDate As Date = Nothing

            ' Each date is read only when its column exists. A present column holding DBNull still
            ' makes CDate throw.
            If dataRow.Table.Columns.IndexOf("DateFrom") >= 0 Then
                dateFrom = CDate(dataRow.Item("DateFrom"))
            End If

            If dataRow.Table.Columns.IndexOf("DateTo") >= 0 Then
                dateTo = CDate(dataRow.Item("DateTo"))
            End If

            If dataRow.Table.Columns.IndexOf("AsAtDate") >= 0 Then
                asAtDate = CDate(dataRow.Item("AsAtDate"))
            End If

            ' The title is used as the file name after reserved characters are replaced, so a
            ' title such as "Invoice: A/B-1" gives "Invoice_ A_B_1.pdf".
            fileName = DoFileNameAutoCorrection(reportTitle)
            Dim fullFileName As String = String.Format("{0}\{1}{2}", filePath, fileName, fileExtension)

            ' CreateDirectory also creates any missing parent folders on the path.
            If Not IO.Directory.Exists(filePath) Then
                IO.Directory.CreateDirectory(filePath)
            End If
            RptMaster.ExportDocument(StiExportFormat.Pdf, fullFileName, setting)

            ' The bare name is kept for display, and the full path is what DoReport_SendEmail
            ' attaches.
            EmailHeader.FileNameAttachment = String.Format("{0}{1}", fileName, fileExtension)
            EmailHeader.FileNameAttachment_FullName = fullFileName

            ' The exported PDF is read back in one Read call into a buffer sized from the file
            ' length.
            Using fileStream As FileStream = New FileStream(fullFileName, FileMode.Open, FileAccess.Read)
                Dim fileBytes(CInt(fileStream.Length) - 1) As Byte
                fileStream.Read(fileBytes, 0, CInt(fileStream.Length))

                fileStream.Close()

                EmailHeader.FileAttachment = fileBytes
                fileBytes = Nothing
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a MailBee SMTP client from the header's server settings, merges placeholders into the
    ''' subject and body, attaches the PDF from DoReport_Build and sends. Sending happens when
    ''' empty-data sending is enabled or master data exists; in every other case it silently skips
    ''' the send. The merged subject and bodies are written back to the header whether or not a send
    ''' happened.
    ''' </summary>
    Public Sub DoReport_SendEmail(ByVal paramEnableEmailSendWithEmptyData As Boolean,
                                  ByVal paramIsRptMaster_MasterData_RecordExists As Boolean)
        Dim outgoingMailServerSMTP As String = EmailHeader.OutgoingMailServerSMTP
        Dim loginUserName As String = EmailHeader.LoginUserName
        Dim loginPassword As String = EmailHeader.LoginPassword_Decrypted
        Dim outgoingMailServerPort As Integer = EmailHeader.OutgoingMailServerPort
        Dim mailServerTimeout As Integer = EmailHeader.MailServerTimeout_Seconds
        Dim enableAuthentication As Boolean = EmailHeader.EnableAuthentication
        Dim enableSSL As Boolean = EmailHeader.EnableSSL

        Dim client As New Smtp()
        Dim server As SmtpServer = Nothing

        ' With authentication the server is added with its credentials and the port is set
        ' afterwards. Without it, the overload taking the host and port is used.
        If enableAuthentication = True Then
            server = client.SmtpServers.Add(outgoingMailServerSMTP, loginUserName, loginPassword)
            server.Port = outgoingMailServerPort
        Else
            server = client.SmtpServers.Add(outgoingMailServerSMTP, outgoingMailServerPort, 1)
        End If

        server.Timeout = mailServerTimeout

        If enableSSL = True Then
            ' The connection is encrypted with STARTTLS; if the server does not offer it, the
            ' session fails rather than going on unencrypted.
            server.SslMode = MailBee.Security.SslStartupMode.UseStartTls
        End If

        ' MailBee throttling: the connection count is left unlimited (-1), there is a 1000 ms
        ' pause interval, at most 50 messages go per session, and up to 20 worker threads are
        ' allowed.
        server.MaxConnectionCount = -1
        server.PauseInterval = 1000
        server.MaxSendPerSessionCount = 50
        client.MaxThreadCount = 20

        Dim isPictureAdded As Boolean = False
        Dim uniqueRelativePicturePath As String = String.Empty

        ' The sender is written as "Name <address>" from the company email settings.
        client.From.AsString = String.Format("{0} <{1}>", EmailHeader.CompanyEmailName, EmailHeader.CompanyEmailAddress)
        ' The subject and plain body are merged before the Try block, so a merge failure here is
        ' not rewrapped. The HTML body is merged only after conversion.
        Dim emailSubject As String = DoReportMailMergeData(EmailHeader.EmailSubject)
        Dim emailMessageBodyMode As String = EmailHeader.EmailMessageBodyMode
        Dim emailMessageBodyPlainText As String = DoReportMailMergeData(EmailHeader.EmailMessageBodyPlainText)
        Dim emailMessageBodyHTML As String = String.Empty

        Try
            'Email To
            Dim stringBuilder As New StringBuilder()

            ' An empty formatted To list leaves the recipient list empty, and the stored full list
            ' is reset to that same empty text.
            If EmailHeader.Email_TO_Formatted <> String.Empty Then
                stringBuilder.Append(EmailHeader.Email_TO_Formatted)
            End If
            EmailHeader.Email_TO_FullList_Formatted = stringBuilder.ToString()
            client.Message.To.AsString = EmailHeader.Email_TO_FullList_Formatted

            'Email CC
            client.Message.Cc.AsString = EmailHeader.Email_CC_Formatted
            'Email BCC
            client.Message.Bcc.AsString = EmailHeader.Email_BCC_Formatted
            'Email Subject
            client.Message.Subject = emailSubject

            'Email Message Body
            If emailMessageBodyMode = SystemEmailMessageBodyMode.PLAIN.ToString Then
                'Plain Text
                client.Message.BodyPlainText = emailMessageBodyPlainText
            ElseIf emailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then
                'HTML
                Dim mailMessage As New System.Net.Mail.MailMessage(EmailHeader.CompanyEmailAddress,
                                                                   EmailHeader.Email_TO_FullList_Formatted)
                mailMessage.Subject = emailSubject

                ' The HTML is loaded into a rich-edit control and exported against a System.Net
                ' MailMessage, which only serves as the exporter's target. The exporter produces
                ' the HTML body and splits embedded images out as separate attachments.
                Dim txtDocumentNote As New SmartAccDocumentNote()
                txtDocumentNote.txtDocumentNote.HtmlText = EmailHeader.EmailMessageBodyHTML
                Dim EmailConverter As New SmartRichEditMailMessageExporter(txtDocumentNote.txtDocumentNote, mailMessage)
                EmailConverter.Export()

                ' Merging after the export replaces placeholders in the generated HTML, not in the
                ' stored source markup.
                emailMessageBodyHTML = DoReportMailMergeData(EmailConverter.HtmlBody)
                client.Message.BodyHtmlText = emailMessageBodyHTML

                If isPictureAdded = False Then
                    ' Each embedded image is attached with its ContentId as both file name and
                    ' content ID, so the cid references in the exported HTML resolve to these
                    ' parts.
                    For Each info As SmartAttachementInfo In EmailConverter.EmbeddedAttachments
                        Dim argHeaders As New MailBee.Mime.HeaderCollection()
                        argHeaders.Add(info.MimeType, info.MimeType, True, 0)
                        Dim argOptions As MailBee.Mime.NewAttachmentOptions = Nothing
                        client.Message.Attachments.Add(info.Stream, info.ContentId, info.ContentId, info.MimeType, argHeaders, argOptions, Nothing)
                        isPictureAdded = True
                    Next
                End If
            Else
                ' Any mode text other than the exact names "PLAIN" or "HTML", such as "1" or
                ' "Html", falls back to a plain-text body.
                client.Message.BodyPlainText = emailMessageBodyPlainText
            End If

            'Email Attachment
            If uniqueRelativePicturePath <> String.Empty Then
                If Not client.Message.Attachments(uniqueRelativePicturePath) Is Nothing Then
                    client.Message.Attachments.Remove(uniqueRelativePicturePath)
                End If
            End If
            ' The PDF is attached from disk by its full path, so the file written by
            ' DoReport_Build must still exist at this point.
            uniqueRelativePicturePath = IO.Path.GetFileName(EmailHeader.FileNameAttachment_FullName)
            client.Message.Attachments.Add(EmailHeader.FileNameAttachment_FullName)

            ' When empty-data sending is off and there are no master-data records, nothing is sent
            ' and no error is raised. For example, (False, False) skips the send, while (False,
            ' True) or (True, anything) sends.
            If paramEnableEmailSendWithEmptyData = True Then
                client.Send()
            ElseIf paramIsRptMaster_MasterData_RecordExists = True Then
                client.Send()
            End If

            ' Stores the merged text on the header for the caller. The HTML body stays empty
            ' unless HTML mode was used.
            EmailHeader.EmailSubject = emailSubject
            EmailHeader.EmailMessageBodyPlainText = emailMessageBodyPlainText
            EmailHeader.EmailMessageBodyHTML = emailMessageBodyHTML
        Catch exSmtp As MailBee.SmtpMail.MailBeeSmtpNegativeResponseException
            Throw New Exception(exSmtp.Message)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Replaces every backslash, ~, #, %, &amp;, *, {, }, /, :, &lt;, &gt;, ?, |, double quote and
    ''' hyphen with "_". Spaces and dots are kept.
    ''' </summary>
    Private Function DoFileNameAutoCorrection(ByVal paramFileName As String) As String
        Dim fileName As String = String.Empty
        Dim regexSearch As String = "[\\~#%&*{}/:<>?|\""" & """-]"
        Dim regexReplace As String = "_"

        fileName = paramFileName
        Dim regex As New Regex(regexSearch)
        Return regex.Replace(fileName, regexReplace)
    End Function

    ''' <summary>
    ''' Replaces the fixed, case-sensitive placeholders with header values. Report dates and today's
    ''' date are formatted as yyyy-MM-dd. Card and document fields are replaced only when they are
    ''' not Nothing, and placeholders not listed here are left in the text.
    ''' </summary>
    Private Function DoReportMailMergeData(paramContent As String) As String
        DoReportMailMergeData = paramContent

        DoReportMailMergeData = DoReportMailMergeData.Replace("{Report_Title}", EmailHeader.ReportTitle)
        DoReportMailMergeData = DoReportMailMergeData.Replace("{Report_DateFrom}", EmailHeader.Report_DateFrom.ToString("yyyy-MM-dd"))
        DoReportMailMergeData = DoReportMailMergeData.Replace("{Report_DateTo}", EmailHeader.Report_DateTo.ToString("yyyy-MM-dd"))
        DoReportMailMergeData = DoReportMailMergeData.Replace("{Report_AsAtDate}", EmailHeader.Report_AsAtDate.ToString("yyyy-MM-dd"))
        DoReportMailMergeData = DoReportMailMergeData.Replace("{Report_Date_Today}", Today.ToString("yyyy-MM-dd"))

        If EmailHeader.DocumentCardID IsNot Nothing Then
            DoReportMailMergeData = DoReportMailMergeData.Replace("{DocumentCardID}", EmailHeader.DocumentCardID)
        End If

        If EmailHeader.DocumentCardName IsNot Nothing Then
            DoReportMailMergeData = DoReportMailMergeData.Replace("{DocumentCardName}", EmailHeader.DocumentCardName)
        End If

        If EmailHeader.DocumentNumber IsNot Nothing Then
            DoReportMailMergeData = DoReportMailMergeData.Replace("{DocumentNumber}", EmailHeader.DocumentNumber)
        End If

        Return DoReportMailMergeData
    End Function

#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns True only when the company's EnableReportCustomQuery value is exactly "Y". No
    ''' matching row (ExecuteScalar gives Nothing), a DBNull value or any error all give False.
    ''' </summary>
    Public Shared Function EnableReportCustomQuery(paramAcCompanyID As String, paramMyDBConnection As AcDBConnection) As Boolean
        EnableReportCustomQuery = False
        Dim result As Object = Nothing

        Using sqlConn As SqlConnection = New SqlConnection(paramMyDBConnection.DBConnectionString)
            Try
                Dim sqlQuery As String = "SELECT EnableReportCustomQuery FROM AcCompanySystemSetting WHERE AcCompanyID = @AcCompanyID"
                Dim sqlComm As SqlCommand = New SqlCommand(sqlQuery, sqlConn)

                sqlComm.Parameters.AddWithValue("@AcCompanyID", paramAcCompanyID)
                sqlConn.Open()
                result = sqlComm.ExecuteScalar
                If result IsNot Nothing Then
                    EnableReportCustomQuery = (result.ToString.Equals("Y"))
                End If
            Catch ex As Exception
                EnableReportCustomQuery = False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Loads the stored procedure's rows into a table named CustomDataSource. Errors are swallowed,
    ''' so a failure returns an empty or partly loaded table; the reader is closed in Finally either
    ''' way.
    ''' </summary>
    Public Shared Function GetReportCustomDataSource(paramAcObjectID As String, paramMyDBConnection As AcDBConnection) As DataTable
        GetReportCustomDataSource = New DataTable("CustomDataSource")
        Dim sdr As SqlDataReader = Nothing

        Using sqlConn As SqlConnection = New SqlConnection(paramMyDBConnection.DBConnectionString)
            Try
                Dim sqlQuery As String = "EXEC pfGetAcReportQueryByObjectID_CustomDataSource @AcObjectID"
                Dim sqlComm As SqlCommand = New SqlCommand(sqlQuery, sqlConn)

                sqlComm.Parameters.AddWithValue("@AcObjectID", paramAcObjectID)
                sqlConn.Open()
                sdr = sqlComm.ExecuteReader
                GetReportCustomDataSource.Load(sdr)
            Catch ex As Exception
            Finally
                If sdr IsNot Nothing Then sdr.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Starts from the caller's default name and replaces it with CustomQueryName when the first
    ''' row's IsCustom is "Y", or with SystemQueryName otherwise. No row or any error leaves the
    ''' default, and only the first row is read.
    ''' </summary>
    Public Shared Function GetReportStoredProcName(paramAcObjectID As String, paramDataSourceName As String, paramDefaultStoredProcName As String, paramMyDBConnection As AcDBConnection) As String
        GetReportStoredProcName = paramDefaultStoredProcName
        Dim sdr As SqlDataReader = Nothing

        Using sqlConn As SqlConnection = New SqlConnection(paramMyDBConnection.DBConnectionString)
            Try
                Dim sqlQuery As String = "EXEC pfGetAcReportQuery @AcObjectID, @DataSourceName"
                Dim sqlComm As SqlCommand = New SqlCommand(sqlQuery, sqlConn)

                sqlComm.Parameters.AddWithValue("@AcObjectID", paramAcObjectID)
                sqlComm.Parameters.AddWithValue("@DataSourceName", paramDataSourceName)
                sqlConn.Open()
                sdr = sqlComm.ExecuteReader

                If sdr.HasRows Then
                    sdr.Read()
                    If sdr.Item("IsCustom").ToString.Equals("Y") Then
                        GetReportStoredProcName = sdr.Item("CustomQueryName").ToString
                    Else
                        GetReportStoredProcName = sdr.Item("SystemQueryName").ToString
                    End If
                End If
            Catch ex As Exception
            Finally
                If sdr IsNot Nothing Then sdr.Close()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' The target table must already have the columns ItemNo, DataSourceName, DataSourceQuery,
    ''' DataSourceQueryFullBind, DataSourceQueryRaw, DateFrom, DateTo and AsAtDate. A missing column
    ''' throws before the row is added.
    ''' </summary>
    Public Shared Sub RegisterReportDataSource(paramDtReportDataSource As DataTable, paramItemNo As Integer,
                                               paramDataSourceName As String,
                                               paramDataSourceQuery As String,
                                               paramDataSourceQueryFullBind As String,
                                               paramDataSourceQueryRaw As String,
                                               paramDateFrom As Date, paramDateTo As Date, paramAsAtDate As Date)
        Dim drDataSource As DataRow = paramDtReportDataSource.NewRow()

        drDataSource("ItemNo") = paramItemNo
        drDataSource("DataSourceName") = paramDataSourceName
        drDataSource("DataSourceQuery") = paramDataSourceQuery
        drDataSource("DataSourceQueryFullBind") = paramDataSourceQueryFullBind
        drDataSource("DataSourceQueryRaw") = paramDataSourceQueryRaw
        drDataSource("DateFrom") = paramDateFrom
        drDataSource("DateTo") = paramDateTo
        drDataSource("AsAtDate") = paramAsAtDate
        paramDtReportDataSource.Rows.Add(drDataSource)
    End Sub
#End Region
End Class

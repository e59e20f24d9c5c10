' Builds and sends one scheduled report e-mail: a header DataRow fills the schedule settings,
' recipient and data-source rows are added as lists, and DataTables are registered into one shared
' DataSet. DoReport_Build then hands that DataSet to the Stimulsoft report, loads the stored
' layout, renders it to a PDF under the application folder and keeps the path and bytes on the
' header. DoReport_SendEmail uses a MailBee SMTP client to send the mail with that PDF attached,
' so it must run after DoReport_Build. A "ReportParams" table with at least one row must be
' registered before the build, normally through DoAddReportData_ReportParams. Subject and body
' placeholders are filled from the header's report title and dates.
Imports System.Text.RegularExpressions
Imports MailBee
Imports MailBee.SmtpMail
Imports MailBee.Pop3Mail
Imports MailBee.Security
Imports SmartAccLibrary
Imports Atp.FileSystem
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Export
Imports Stimulsoft.Base
Imports System.Net.Mail

Public Class SmartEmailScheduleManager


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
    ''' Compared by member name, not by number: DoReport_SendEmail checks EmailMessageBodyMode
    ''' against "PLAIN" or "HTML".
    ''' </summary>
    Public Enum SystemEmailMessageBodyMode
        PLAIN = 1
        HTML = 2
    End Enum


    Private FEmailHeader As SmartEmailScheduleHeader
    Private FEmailRecipients As List(Of SmartEmailScheduleRecipient)
    Private FEmailReportDataSources As List(Of SmartEmailScheduleReportDataSource)

    ''' <summary>
    ''' Created by DoStiReport_Init in the constructor; DoReport_Build registers data on it, loads
    ''' the layout and renders it.
    ''' </summary>
    Private FRptMaster As StiReport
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

    Public Property RptMaster() As StiReport
        Get
            Return FRptMaster
        End Get
        Set(value As StiReport)
            FRptMaster = value
        End Set
    End Property


    Private FdsReport As DataSet
    ''' <summary>
    ''' Shared target of every DoRegisterData call; DoReport_Build registers the whole set with the
    ''' report and reads the first "ReportParams" row from it.
    ''' </summary>
    Public Property dsReport() As DataSet
        Get
            Return FdsReport
        End Get
        Set(value As DataSet)
            FdsReport = value
        End Set
    End Property

    Private FdtReportParams As DataTable

    ''' <summary>
    ''' Copies the header row into a new header object after creating the empty DataSet, report and
    ''' lists. Text columns go through ToString, so a DBNull becomes an empty string. The Convert
    ''' calls and the Byte() cast throw on DBNull, so the port, timeout, item numbers, all five
    ''' dates and ReportFormat must be present.
    ''' </summary>
    Public Sub New(paramHeaderRow As DataRow)

        dsReport = New DataSet("DSReport")

        DoStiReport_Init()

        FEmailHeader = New SmartEmailScheduleHeader
        FEmailRecipients = New List(Of SmartEmailScheduleRecipient)
        FEmailReportDataSources = New List(Of SmartEmailScheduleReportDataSource)

        With FEmailHeader
            .AcCompanyID = paramHeaderRow("AcCompanyID").ToString
            .AcEmailScheduleMID = paramHeaderRow("AcEmailScheduleMID").ToString
            .AcEmailScheduleMDesc = paramHeaderRow("AcEmailScheduleMDesc").ToString
            .AcCompanyEmailSettingID = paramHeaderRow("AcCompanyEmailSettingID").ToString
            .AcCompanyEmailMessageID = paramHeaderRow("AcCompanyEmailMessageID").ToString
            .Email_TO = paramHeaderRow("Email_TO").ToString
            .AcObjectID = paramHeaderRow("AcObjectID").ToString
            .AcReportFormatID = paramHeaderRow("AcReportFormatID").ToString
            .AcUserID = paramHeaderRow("AcUserID").ToString
            .AcUserName = paramHeaderRow("AcUserName").ToString

            .CompanyEmailAddress = paramHeaderRow("CompanyEmailAddress").ToString
            .CompanyEmailName = paramHeaderRow("CompanyEmailName").ToString
            .OutgoingMailServerSMTP = paramHeaderRow("OutgoingMailServerSMTP").ToString
            .OutgoingMailServerPort = Convert.ToInt32(paramHeaderRow("OutgoingMailServerPort"))
            .MailServerTimeout = Convert.ToInt32(paramHeaderRow("MailServerTimeout"))
            .IsEnableAuthentication = paramHeaderRow("IsEnableAuthentication").ToString
            .LoginUserName = paramHeaderRow("LoginUserName").ToString
            .LoginPassword = paramHeaderRow("LoginPassword").ToString
            .IsEnableSSL = paramHeaderRow("IsEnableSSL").ToString

            .EmailSubject = paramHeaderRow("EmailSubject").ToString
            .EmailMessageBodyMode = paramHeaderRow("EmailMessageBodyMode").ToString
            .EmailMessageBodyPlainText = paramHeaderRow("EmailMessageBodyPlainText").ToString
            .EmailMessageBodyHTML = paramHeaderRow("EmailMessageBodyHTML").ToString
            .Email_CC = paramHeaderRow("Email_CC").ToString
            .Email_BCC = paramHeaderRow("Email_BCC").ToString

            .ItemNo = Convert.ToInt32(paramHeaderRow("ItemNo"))
            ' Read as a decimal and then narrowed with CInt, which rounds to even: 2.5 becomes 2
            ' and 3.5 becomes 4.
            .ItemDisplaySeq = CInt(Convert.ToDecimal(paramHeaderRow("ItemDisplaySeq")))

            .ScheduleDate = Convert.ToDateTime(paramHeaderRow("ScheduleDate"))
            .ScheduleDateTime = Convert.ToDateTime(paramHeaderRow("ScheduleDateTime"))

            .Report_AsAtDate = Convert.ToDateTime(paramHeaderRow("Report_AsAtDate"))
            .Report_DateFrom = Convert.ToDateTime(paramHeaderRow("Report_DateFrom"))
            .Report_DateTo = Convert.ToDateTime(paramHeaderRow("Report_DateTo"))


            .ReportTitle = paramHeaderRow("ReportTitle").ToString
            .ReportFormat = CType(paramHeaderRow("ReportFormat"), Byte())
        End With


    End Sub

    Private Sub DoStiReport_Init()

        FRptMaster = New StiReport
        With FRptMaster

            .EngineVersion = Stimulsoft.Report.Engine.StiEngineVersion.EngineV2
            .ScriptLanguage = StiReportLanguageType.VB
            .ReportAlias = "Report"
            .ReportName = "Report"

        End With


    End Sub

    ''' <summary>
    ''' Appends to the existing list and never clears it, so calling twice with the same table gives
    ''' duplicate recipients. Any failure is rethrown as a plain Exception carrying only the
    ''' message.
    ''' </summary>
    Public Sub DoAddEmailRecipients(paramEmailRecipients As DataTable)

        Try


            For Each dtRow As DataRow In paramEmailRecipients.Rows

                Dim objEmailRecipient As New SmartEmailScheduleRecipient

                objEmailRecipient.AcEmailScheduleMID = dtRow("AcEmailScheduleMID").ToString
                objEmailRecipient.AcEmailScheduleRecipient_ItemNo = Convert.ToInt32(dtRow("AcEmailScheduleRecipient_ItemNo"))
                objEmailRecipient.AcEmailRecipientD_ItemNo = Convert.ToInt32(dtRow("AcEmailRecipientD_ItemNo"))
                objEmailRecipient.AcEmailRecipientMID = dtRow("AcEmailRecipientMID").ToString
                objEmailRecipient.AcEmailRecipientID = dtRow("AcEmailRecipientID").ToString
                objEmailRecipient.AcEmailRecipientName = dtRow("AcEmailRecipientName").ToString
                objEmailRecipient.Email = dtRow("Email").ToString
                objEmailRecipient.AcCompanyID = dtRow("AcCompanyID").ToString

                FEmailRecipients.Add(objEmailRecipient)

            Next

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Appends one data-source entry per row. Like the recipients, repeated calls add to the list
    ''' rather than replacing it.
    ''' </summary>
    Public Sub DoAddEmailReportDataSources(paramEmailReportDataSources As DataTable)

        Try


            For Each dtRow As DataRow In paramEmailReportDataSources.Rows

                Dim objEmailReportDataSource As New SmartEmailScheduleReportDataSource
                With objEmailReportDataSource
                    .AcEmailScheduleDReportQueryID = dtRow("AcEmailScheduleDReportQueryID").ToString
                    .AcEmailScheduleMID = dtRow("AcEmailScheduleMID").ToString
                    .ItemNo = Convert.ToInt32(dtRow("ItemNo"))
                    .ItemDisplaySeq = Convert.ToInt32(dtRow("ItemDisplaySeq"))
                    .Report_AsAtDate = Convert.ToDateTime(dtRow("Report_AsAtDate"))
                    .Report_DateFrom = Convert.ToDateTime(dtRow("Report_DateFrom"))
                    .Report_DateTo = Convert.ToDateTime(dtRow("Report_DateTo"))

                    .DataSourceName = dtRow("DataSourceName").ToString
                    .DataSourceQuery = dtRow("DataSourceQuery").ToString
                    .DataSourceQueryPartialBinded = dtRow("DataSourceQueryPartialBinded").ToString
                    .DataSourceQueryRaw = dtRow("DataSourceQueryRaw").ToString
                    ' A DBNull object column leaves DataSourceObject at its default.
                    ' DoAddReportData_ReportParams needs this blob for the "ReportParams" entry.
                    If dtRow("DataSourceObject") IsNot DBNull.Value Then
                        .DataSourceObject = CType(dtRow("DataSourceObject"), Byte())
                    End If

                    .AcCompanyID = dtRow("AcCompanyID").ToString

                End With

                FEmailReportDataSources.Add(objEmailReportDataSource)

            Next

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    Public Sub DoAddReportData_CompanyProfile(paramCompany As DataTable, paramDataSourceName As String)

        DoRegisterData(paramCompany, paramDataSourceName)

    End Sub
    Public Sub DoAddReportData_UserProfile(paramUser As DataTable, paramDataSourceName As String)

        DoRegisterData(paramUser, paramDataSourceName)

    End Sub

    ''' <summary>
    ''' Scans every data source whose name equals "ReportParams" exactly (case-sensitive). Each blob
    ''' is decompressed, XML-deserialized into a dataset, and its "ReportParams" table is
    ''' registered. If several entries match, the last one registered replaces the earlier ones.
    ''' </summary>
    Public Sub DoAddReportData_ReportParams()

        Try


            For Each dtRow As SmartEmailScheduleReportDataSource In FEmailReportDataSources
                If dtRow.DataSourceName.Equals("ReportParams") Then
                    Dim objSerializeData As New SerializeReportDataset
                    objSerializeData = GenericXmlSerializer.DeserializeObject(Of SerializeReportDataset)(SmartLib.Decompress(dtRow.DataSourceObject))

                    If objSerializeData.DsReport.Tables("ReportParams") IsNot Nothing Then
                        ' Copy is needed because a DataTable can belong to only one DataSet, and
                        ' the original still belongs to the deserialized one.
                        DoRegisterData(objSerializeData.DsReport.Tables("ReportParams").Copy, "ReportParams")
                    End If

                End If
            Next

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub
    Public Sub DoAddReportData(paramUser As DataTable, paramDataSourceName As String)

        DoRegisterData(paramUser, paramDataSourceName)

    End Sub

    ''' <summary>
    ''' Renames the incoming table and adds it to dsReport, replacing any table that already has
    ''' that name, so the last registration of a name wins.
    ''' </summary>
    Private Sub DoRegisterData(dt As DataTable, sDataTableName As String)

        Try

            dt.TableName = sDataTableName
            ' Any "ReportMasterData" table is dropped on every call, including calls for other
            ' names. A "ReportMasterData" registration therefore survives only if it is the final
            ' one before DoReport_Build.
            If dsReport.Tables("ReportMasterData") IsNot Nothing Then
                dsReport.Tables.Remove("ReportMasterData")
            End If


            ' All relations are cleared on each call, so relations defined between registered
            ' tables are not kept.
            dsReport.Relations.Clear()

            If dsReport.Tables(sDataTableName) IsNot Nothing Then
                ' Constraints on every table are cleared first so that keys tied to the old table
                ' cannot block its removal.
                For Each dtLoop As DataTable In dsReport.Tables
                    dsReport.Tables(dtLoop.TableName).Constraints.Clear()
                Next
                dsReport.Tables.Remove(sDataTableName)
            End If

            dsReport.Tables.Add(dt)


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The order matters: data is registered on the report, then the compressed, XML-serialized
    ''' layout from the header is loaded and rendered. The result is exported as a PDF and read back
    ''' so the header holds its name, full path and bytes for DoReport_SendEmail.
    ''' </summary>
    Public Sub DoReport_Build()
        Try

            RptMaster.RegData(Me.dsReport)

            Dim objSerializeReport = New SerializeStiReportFormat

            objSerializeReport = GenericXmlSerializer.DeserializeObject(Of SerializeStiReportFormat)(SmartLib.Decompress(FEmailHeader.ReportFormat))

            RptMaster.Load(objSerializeReport.ReportFormat)

            RptMaster.Render(False)

            Dim settingsPdf As New StiPdfExportSettings()
            ' The batch ID is a 15-character local timestamp, an underscore, and the first six
            ' characters of a new GUID, so each build writes to its own folder.
            Dim sFileBatchID As String = String.Format("{0}_{1}", Now.ToString("yyyyMMdd_hhmmss"), Guid.NewGuid.ToString.Substring(0, 6))
            EmailHeader.FileBatchID = sFileBatchID

            ' Resulting layout: <startup
            ' folder>\Email\Schedule\<AcObjectID>\<FileBatchID>\<sanitized title>.pdf.
            Dim sFilePathSource As String = String.Format("{0}\Email\Schedule\{1}\{2}", Application.StartupPath, EmailHeader.AcObjectID, EmailHeader.FileBatchID)
            Dim sFileExtension As String = ".pdf"
            Dim sFileNameAutoCorrected As String = String.Empty
            Dim sReportTitle = EmailHeader.ReportTitle
            Dim sAcReportFormatID = EmailHeader.AcReportFormatID
            ' Throws if "ReportParams" was never registered or has no rows, so that table must be
            ' registered before building.
            Dim dt As DataRow = dsReport.Tables("ReportParams").Rows(0)

            Dim dtDateFrom As DateTime = New Date
            Dim dtDateTo As DateTime = New Date
            Dim dtAsAtDate As DateTime = New Date


            If dt.Table.Columns.IndexOf("DateFrom") >= 0 Then dtDateFrom = Convert.ToDateTime(dt("DateFrom"))
            If dt.Table.Columns.IndexOf("DateTo") >= 0 Then dtDateTo = Convert.ToDateTime(dt("DateTo"))
            If dt.Table.Columns.IndexOf("AsAtDate") >= 0 Then dtAsAtDate = Convert.ToDateTime(dt("AsAtDate"))

            ' The report title becomes the file name with reserved characters replaced; for
            ' example, "Sales A/B: Q1-Final" becomes "Sales A_B_ Q1_Final".
            sFileNameAutoCorrected = DoFileNameAutoCorrection(sReportTitle)


            Dim sSavingPath As String = String.Format("{0}\{1}{2}", sFilePathSource, sFileNameAutoCorrected, sFileExtension)

            ' CreateDirectory also creates any missing parent folders, so the Email\Schedule tree
            ' does not need to exist beforehand.
            If System.IO.Directory.Exists(sFilePathSource) = False Then
                System.IO.Directory.CreateDirectory(sFilePathSource)
            End If

            RptMaster.ExportDocument(StiExportFormat.Pdf, sSavingPath, settingsPdf)

            EmailHeader.FileNameAttachment = sFileNameAutoCorrected + sFileExtension
            EmailHeader.FileNameAttachment_FullName = sSavingPath

            ' The exported file is read back in full so the header also carries the attachment
            ' bytes, not just the path.
            Using fStream As System.IO.FileStream = New System.IO.FileStream(sSavingPath, IO.FileMode.Open, IO.FileAccess.Read)

                Dim data(CInt(fStream.Length) - 1) As Byte
                fStream.Read(data, 0, CInt(fStream.Length))
                fStream.Close()
                EmailHeader.FileAttachment = data
                data = Nothing

            End Using


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the message from the header and sends it only when sending with empty data is enabled
    ''' or master data records exist. Otherwise the message is built but not sent. In both cases the
    ''' merged subject and bodies are written back to the header.
    ''' </summary>
    Public Sub DoReport_SendEmail(paramEnableEmailSendWithEmptyData As Boolean, paramIsRptMaster_MasterData_RecordExists As Boolean)

        Dim sEmailSMTPServer = EmailHeader.OutgoingMailServerSMTP
        Dim sEmailCredentialUser = EmailHeader.LoginUserName
        Dim sEmailCredentialPassword = EmailHeader.LoginPassword_Decrypted

        Dim iEmailOutgoingMailServerPort = EmailHeader.OutgoingMailServerPort
        Dim iEmailOutgoingMailTimeoutInSeconds = EmailHeader.MailServerTimeout_Seconds
        Dim bEmailEnableAuthentication = EmailHeader.EnableAuthentication
        Dim bEmailEnableSSL = EmailHeader.EnableSSL

        Dim smtp As MailBee.SmtpMail.Smtp = New MailBee.SmtpMail.Smtp
        Dim server As SmtpServer = Nothing

        ' With authentication, the server is added with the stored user and password and the port
        ' is set afterwards. Without it, the port is passed directly and authentication is
        ' explicitly disabled.
        If bEmailEnableAuthentication = True Then
            server = smtp.SmtpServers.Add(sEmailSMTPServer, sEmailCredentialUser, sEmailCredentialPassword)
            server.Port = iEmailOutgoingMailServerPort
        Else
            server = smtp.SmtpServers.Add(sEmailSMTPServer, iEmailOutgoingMailServerPort, AuthenticationMethods.None)
        End If

        server.Timeout = iEmailOutgoingMailTimeoutInSeconds
        If bEmailEnableSSL = True Then
            ' STARTTLS is required; the send fails if the server does not offer it.
            server.SslMode = SslStartupMode.UseStartTls
        End If

        server.MaxConnectionCount = -1
        server.PauseInterval = 1000
        server.MaxSendPerSessionCount = 50

        smtp.MaxThreadCount = 20

        Dim bEmailBodyHasUploadedImage As Boolean = False
        Dim sEmbeddedAttachmentID_HasSent As String = String.Empty

        ' The sender is formatted as "Name <address>" from the company e-mail settings.
        smtp.From.AsString = String.Format("{0} <{1}>", EmailHeader.CompanyEmailName, EmailHeader.CompanyEmailAddress)

        ' Placeholders are merged before the try block, so the subject and plain-text body are
        ' resolved even when no plain-text body is used.
        Dim sEmailSubject As String = DoReportMailMergeData(EmailHeader.EmailSubject)
        Dim sEmailMessageBodyMode As String = EmailHeader.EmailMessageBodyMode
        Dim sEmailMessagePlainText As String = DoReportMailMergeData(EmailHeader.EmailMessageBodyPlainText)
        Dim sEmailMessageBodyHTML As String = String.Empty

        Try
            Dim sbEmailRecipients As New System.Text.StringBuilder()

            ' The To list puts the header's formatted addresses first, followed by each recipient,
            ' all joined with ", ". For example, header "a@x" plus recipients Ann with "b@y;c@y"
            ' and Bob with "d@z" gives "a@x, Ann <b@y>, Ann <c@y>, Bob <d@z>".
            If EmailHeader.Email_TO_Formatted <> String.Empty Then
                sbEmailRecipients.Append(EmailHeader.Email_TO_Formatted)
            End If
            If FEmailRecipients.Count > 0 Then
                Dim xCount As Integer = 1
                ' The separator is only added when header addresses already exist, so the list
                ' never starts with a comma.
                If sbEmailRecipients.Length > 0 Then
                    sbEmailRecipients.Append(", ")
                End If

                For Each itmEmail As SmartEmailScheduleRecipient In FEmailRecipients
                    sbEmailRecipients.Append(itmEmail.EmailWithName)

                    If xCount < FEmailRecipients.Count Then
                        sbEmailRecipients.Append(", ")
                    End If
                    xCount += 1
                Next
            End If


            EmailHeader.Email_TO_FullList_Formatted = sbEmailRecipients.ToString

            smtp.Message.To.AsString = EmailHeader.Email_TO_FullList_Formatted
            smtp.Message.Cc.AsString = EmailHeader.Email_CC_Formatted
            smtp.Message.Bcc.AsString = EmailHeader.Email_BCC_Formatted

            smtp.Message.Subject = sEmailSubject

            ' A mode that matches neither name exactly, such as "html" or "2", falls through to
            ' the plain-text branch.
            If sEmailMessageBodyMode = SystemEmailMessageBodyMode.PLAIN.ToString Then
                smtp.Message.BodyPlainText = sEmailMessagePlainText
            ElseIf sEmailMessageBodyMode = SystemEmailMessageBodyMode.HTML.ToString Then

                Dim mailMsg As System.Net.Mail.MailMessage
                ' This message is only a target for the rich-edit exporter and is not sent. Its
                ' constructor still parses the full recipient list, so a malformed address fails
                ' here.
                mailMsg = New System.Net.Mail.MailMessage(EmailHeader.CompanyEmailAddress, EmailHeader.Email_TO_FullList_Formatted)
                mailMsg.Subject = sEmailSubject

                ' A note control is created so its rich-text editor can load the stored HTML,
                ' letting the exporter produce mail-ready HTML and embedded objects.
                Dim _HelperAcCompanyEmailSetting As New SmartAccDocumentNote
                _HelperAcCompanyEmailSetting.txtDocumentNote.HtmlText = EmailHeader.EmailMessageBodyHTML

                Dim exporter As New SmartRichEditMailMessageExporter(_HelperAcCompanyEmailSetting.txtDocumentNote, mailMsg)


                ' Export HTML and attached objects.
                exporter.Export()

                ' Set message body to resulting HTML.
                sEmailMessageBodyHTML = DoReportMailMergeData(exporter.HtmlBody)
                ' Merge runs on the exporter's output, so placeholders in the stored HTML are
                ' replaced in the final body.
                smtp.Message.BodyHtmlText = sEmailMessageBodyHTML


                If bEmailBodyHasUploadedImage = False Then
                    ' Each embedded object is attached using its ContentId as both name and
                    ' content ID, so references in the exported HTML can resolve to the
                    ' attachment.
                    For Each itm As SmartAttachementInfo In exporter.EmbeddedAttachments
                        Dim hdsNewHeaders As New MailBee.Mime.HeaderCollection()
                        hdsNewHeaders.Add(itm.MimeType, itm.MimeType, True, 0)
                        Dim objNewAttachementOptions As MailBee.Mime.NewAttachmentOptions
                        objNewAttachementOptions = New MailBee.Mime.NewAttachmentOptions
                        smtp.Message.Attachments.Add(itm.Stream, itm.ContentId, itm.ContentId, itm.MimeType, hdsNewHeaders, objNewAttachementOptions)
                        bEmailBodyHasUploadedImage = True
                    Next
                End If
            Else
                smtp.Message.BodyPlainText = sEmailMessagePlainText

            End If

            If sEmbeddedAttachmentID_HasSent <> String.Empty Then
                If smtp.Message.Attachments(sEmbeddedAttachmentID_HasSent) IsNot Nothing Then
                    smtp.Message.Attachments.Remove(sEmbeddedAttachmentID_HasSent)
                End If
            End If
            sEmbeddedAttachmentID_HasSent = System.IO.Path.GetFileName(EmailHeader.FileNameAttachment_FullName)
            ' Attaches the PDF by the full path recorded by DoReport_Build. Without a prior build
            ' this path is empty and the add fails.
            smtp.Message.Attachments.Add(EmailHeader.FileNameAttachment_FullName)

            If paramEnableEmailSendWithEmptyData = True Then
                smtp.Send()
            Else
                If paramIsRptMaster_MasterData_RecordExists = True Then
                    smtp.Send()
                End If
            End If

            ' The merged subject and bodies overwrite the header's templates, so a later merge on
            ' this header finds no placeholders left to replace.
            EmailHeader.EmailSubject = sEmailSubject
            EmailHeader.EmailMessageBodyPlainText = sEmailMessagePlainText
            EmailHeader.EmailMessageBodyHTML = sEmailMessageBodyHTML

        Catch exN As MailBeeSmtpNegativeResponseException
            Throw New Exception(exN.Message)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Replaces each backslash, tilde, #, %, &amp;, *, braces, slash, colon, angle brackets, ?,
    ''' pipe, double quote or hyphen with an underscore. Spaces and all other characters are kept.
    ''' </summary>
    Private Function DoFileNameAutoCorrection(paramFileName As String) As String
        Dim sFileNameAutoCorrected = String.Empty
        Dim sFileNameAutoCorrectionPattern = "[\\~#%&*{}/:<>?|\""""-]"
        Dim sFileNameAutoCorrectionReplacement = "_"
        Dim sFileNameToBeCorrected = paramFileName

        Dim rgx As New Regex(sFileNameAutoCorrectionPattern)
        Dim sCorrectedFileName As String = rgx.Replace(sFileNameToBeCorrected, sFileNameAutoCorrectionReplacement)

        Return sCorrectedFileName
    End Function

    ''' <summary>
    ''' Replaces exact, case-sensitive placeholders with the header's report title and dates, and
    ''' with today's local date, all formatted yyyy-MM-dd. For example, "{Report_Title} as at
    ''' {Report_AsAtDate}" with title "Aged Debtors" gives "Aged Debtors as at " followed by the
    ''' as-at date in that format.
    ''' </summary>
    Private Function DoReportMailMergeData(paramContent As String) As String

        Dim sContent As String = paramContent

        Dim sContentMerged As String = sContent _
            .Replace("{Report_Title}", EmailHeader.ReportTitle) _
            .Replace("{Report_DateFrom}", EmailHeader.Report_DateFrom.ToString("yyyy-MM-dd")) _
            .Replace("{Report_DateTo}", EmailHeader.Report_DateTo.ToString("yyyy-MM-dd")) _
            .Replace("{Report_AsAtDate}", EmailHeader.Report_AsAtDate.ToString("yyyy-MM-dd")) _
            .Replace("{Report_Date_Today}", Today.ToString("yyyy-MM-dd"))

        Return sContentMerged

    End Function

End Class

''' <summary>
''' Holds one recipient row added by DoAddEmailRecipients; DoReport_SendEmail uses only
''' EmailWithName when building the To list.
''' </summary>
Public Class SmartEmailScheduleRecipient


    Public Property AcEmailScheduleMID As String
    Public Property AcEmailScheduleRecipient_ItemNo As Integer
    Public Property AcEmailRecipientD_ItemNo As Integer
    Public Property AcEmailRecipientMID As String
    Public Property AcEmailRecipientID As String
    Public Property AcEmailRecipientName As String
    Public Property Email As String
    Public Property AcCompanyID As String
    ''' <summary>
    ''' Each semicolon-separated address in Email gets its own name entry, comma-separated. Example:
    ''' "b@y;c@y" becomes "Ann &lt;b@y&gt;, Ann &lt;c@y&gt;".
    ''' </summary>
    Public ReadOnly Property EmailWithName As String
        Get
            Dim lstAddresses As New List(Of String)
            ' Each part is trimmed, and blank parts between or after semicolons are skipped.
            For Each sAddress As String In Email.Split(";"c)
                If sAddress.Trim <> String.Empty Then
                    lstAddresses.Add(String.Format("{0} <{1}>", AcEmailRecipientName, sAddress.Trim))
                End If
            Next
            ' When no non-blank address is found, the raw Email is used as is: an empty Email
            ' gives "Ann <>".
            If lstAddresses.Count = 0 Then Return String.Format("{0} <{1}>", AcEmailRecipientName, Email)
            Return String.Join(", ", lstAddresses)
        End Get
    End Property

End Class

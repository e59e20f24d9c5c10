' Holds everything needed to send one scheduled email carrying a report attachment: the schedule
' and recipient identifiers, the SMTP account settings, the message subject and body, the report
' date parameters, and the exported report bytes. Callers fill the plain properties. The read-only
' properties derive sending values from them: "Y" flags become Booleans, the export format picks
' the file extension, the stored password is decrypted, the timeout is scaled, and
' semicolon-separated address lists become comma-separated.
#Region "Imports"

Imports System.Net.Http
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports DevExpress.XtraRichEdit.Model
Imports System.Data.SqlClient
Imports SmartAccLibrary

#End Region

Public Class SmartEmailScheduleHeader


    Public Property AcCompanyID As String
    Public Property AcEmailScheduleMID As String
    Public Property AcEmailScheduleMDesc As String
    Public Property AcCompanyEmailSettingID As String
    Public Property AcCompanyEmailMessageID As String
    Public Property Email_TO As String
    Public Property AcObjectID As String
    Public Property AcReportFormatID As String
    Public Property AcUserID As String
    Public Property AcUserName As String

    Public Property CompanyEmailAddress As String
    Public Property CompanyEmailName As String
    Public Property OutgoingMailServerSMTP As String
    Public Property OutgoingMailServerPort As Integer
    Public Property MailServerTimeout As Integer
    Public Property IsEnableAuthentication As String
    Public Property LoginUserName As String
    Public Property LoginPassword As String
    Public Property IsEnableSSL As String

    Public Property EmailSubject As String
    Public Property EmailMessageBodyMode As String  'THIS CAN BE PLAIN TEXT or HTML 
    Public Property EmailMessageBodyPlainText As String
    Public Property EmailMessageBodyHTML As String
    Public Property Email_CC As String
    Public Property Email_BCC As String
    Public Property ItemNo As Integer
    Public Property ItemDisplaySeq As Integer
    Public Property ScheduleDate As DateTime
    Public Property ScheduleDateTime As DateTime
    Public Property Report_AsAtDate As DateTime
    Public Property Report_DateFrom As DateTime
    Public Property Report_DateTo As DateTime
    Public Property ReportTitle As String
    Public Property ReportFormat As Byte()
    ''' <summary>
    ''' Defaults to "PDF"; only a case-insensitive "EXCEL" switches the attachment to a spreadsheet,
    ''' as IsExcelFormat shows.
    ''' </summary>
    Public Property ReportExportFormat As String = "PDF"

    ' Attachment format helpers
    Public ReadOnly Property IsExcelFormat As Boolean
        Get
            ' The match ignores case, so "excel" or "Excel" both count, while Nothing or any other
            ' text yields False.
            Return String.Equals(ReportExportFormat, "EXCEL", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

    Public ReadOnly Property AttachmentFileExtension As String
        Get
            ' Any format that is not Excel, including an empty or unknown value, falls back to
            ' ".pdf".
            Return If(IsExcelFormat, ".xlsx", ".pdf")
        End Get
    End Property

    Public ReadOnly Property EnableAuthentication As Boolean
        Get
            ' The comparison is case-sensitive, so "y" or Nothing gives False.
            Return (IsEnableAuthentication = "Y")
        End Get
    End Property
    Public ReadOnly Property EnableSSL As Boolean
        Get
            Return (IsEnableSSL = "Y")
        End Get
    End Property
    Public ReadOnly Property LoginPassword_Decrypted As String
        Get
            Dim strVal As String = Me.LoginPassword
            Dim crypt As New SmartAccLibrary.SmartAcc.Security.SmartAccSecurity(SmartAccLibrary.SmartAccSecureKey.SmartTripleDesKey, SmartAccLibrary.SmartAccSecureKey.SmartTripleDesIV)
            Try
                ' If decryption throws, the exception is swallowed and the raw stored
                ' LoginPassword is returned unchanged.
                strVal = crypt.Decrypt(Me.LoginPassword)
            Catch ex As Exception
            End Try
            Return strVal
        End Get
    End Property
    Public ReadOnly Property MailServerTimeout_Seconds As Integer
        Get
            ' Multiplies the stored value by 1000, so a stored timeout of 30 is returned as 30000.
            Return Me.MailServerTimeout * 1000
        End Get
    End Property
    ' The Email_CC value uses semi-colon (;) between email address, but for MailBee is using comma (,). This property will replace the ; with , when used.
    Public ReadOnly Property Email_CC_Formatted As String
        Get
            Return Me.Email_CC.Replace(";", ",")
        End Get
    End Property

    Public ReadOnly Property Email_BCC_Formatted As String
        Get
            ' Same separator conversion as Email_CC_Formatted, with the same requirement that
            ' Email_BCC is set.
            Return Me.Email_BCC.Replace(";", ",")
        End Get
    End Property

    ' The Email_TO value uses semi-colon (;) between email address, but for MailBee is using comma (,). This property will replace the ; with , when used.
    Public ReadOnly Property Email_TO_Formatted As String
        Get
            ' Email_TO must be set before this is read; every semicolon becomes a comma, including
            ' a trailing one.
            Return Me.Email_TO.Replace(";", ",")

        End Get
    End Property
    Public Property MyCompanyEmailSetting As AcCompanyEmailSetting
    Public Property Email_TO_FullList_Formatted As String
    Public Property FileNameAttachment As String
    Public Property FileNameAttachment_FullName As String
    Public Property FileAttachment As Byte()
    Public Property FileBatchID As String

End Class

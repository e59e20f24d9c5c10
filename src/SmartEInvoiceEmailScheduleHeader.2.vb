' Holds the data for one scheduled e-invoice email: the source document, the SMTP connection
' settings, the message text, the report dates and the attachment. Callers fill the writable
' properties. The read-only properties then derive values from them on each read. "Y" flags become
' Booleans, the stored login password is decrypted with a key and IV from SmartAccSecureKey, the
' timeout is scaled by 1000, and semicolon-separated recipient lists are rewritten with commas.
Imports System.ComponentModel.DataAnnotations
Imports SmartAccLibrary
Imports SmartAccLibrary.SmartAcc.Security

Public Class SmartEInvoiceEmailScheduleHeader
    Public Property AcCompanyID As String
    Public Property AcEInvoiceEmailScheduleMID As String
    Public Property AcEInvoiceEmailMID As String
    Public Property AcEInvoiceTaskMID As String
    Public Property AcEInvoiceProjectMID As String
    Public Property AcLocationID As String
    Public Property DocumentSource As String
    Public Property DocumentType As String
    Public Property DocumentDate As Date
    Public Property DocumentCardID As String
    Public Property DocumentCardName As String
    Public Property DocumentNumber As String
    Public Property ReferenceNumber As String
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
    Public Property EmailMessageBodyMode As String
    Public Property EmailMessageBodyPlainText As String
    Public Property EmailMessageBodyHTML As String
    Public Property Email_CC As String
    Public Property Email_BCC As String
    Public Property ItemNo As Integer
    Public Property ItemDisplaySeq As Integer
    Public Property ScheduleDate As Date
    Public Property ScheduleDateTime As Date
    Public Property Report_AsAtDate As Date
    Public Property Report_DateFrom As Date
    Public Property Report_DateTo As Date
    Public Property ReportTitle As String
    Public Property ReportFormat As Byte()

    ReadOnly Property EnableAuthentication As Boolean
        Get
            ' Any value other than "Y", including Nothing or an empty string, gives False.
            Return IsEnableAuthentication = "Y"
        End Get
    End Property

    ReadOnly Property EnableSSL As Boolean
        Get
            ' Uses the same "Y" rule as EnableAuthentication.
            Return IsEnableSSL = "Y"
        End Get
    End Property

    ReadOnly Property LoginPassword_Decrypted As String
        Get
            ' Starts with the stored value so the property still returns something if decryption
            ' fails.
            Dim decryptValue As String = LoginPassword

            Dim cryptKey As String = SmartAccSecureKey.SmartTripleDesKey()
            Dim cryptIv As String = SmartAccSecureKey.SmartTripleDesIV()
            Dim cryptPass As New SmartAccSecurity(cryptKey, cryptIv)
            Try
                ' When Decrypt throws, the exception is swallowed and the stored LoginPassword is
                ' returned unchanged.
                decryptValue = cryptPass.Decrypt(LoginPassword)
            Catch ex As Exception

            End Try

            Return decryptValue
        End Get
    End Property

    ReadOnly Property MailServerTimeout_Seconds As Integer
        Get
            ' Reads the stored value as seconds and returns milliseconds, so 30 gives 30000. Any
            ' stored value above 2147483 overflows Integer and throws.
            Return MailServerTimeout * 1000
        End Get
    End Property

    ReadOnly Property Email_CC_Formatted As String
        Get
            Return Email_CC.Replace(";", ",")
        End Get
    End Property

    ReadOnly Property Email_BCC_Formatted As String
        Get
            ' Uses the same semicolon-to-comma rewrite and Nothing behaviour as
            ' Email_CC_Formatted.
            Return Email_BCC.Replace(";", ",")
        End Get
    End Property

    ReadOnly Property Email_TO_Formatted As String
        Get
            Return Email_TO.Replace(";", ",")
        End Get
    End Property

    ''' <summary>
    ''' Is stored as set by callers and not derived from Email_TO here.
    ''' </summary>
    Public Property Email_TO_FullList_Formatted As String

    Public Property FileNameAttachment As String
    Public Property FileNameAttachment_FullName As String
    Public Property FileAttachment As Byte()
    Public Property FileBatchID As String
End Class

' Holds one scheduled email job as settable properties: sender account and SMTP settings,
' recipients, message body, report parameters and an attachment. Read-only properties derive
' values for sending: Y/N flags become Booleans, semicolon-separated address lists become
' comma-separated, and the stored login password is decrypted on each read.
Imports SmartAccLibrary
Imports SmartAccLibrary.SmartAcc.Security

Public Class SmartEmailScheduleHeader

    Property AcCompanyID As String
    Property AcEmailScheduleMID As String
    Property AcEmailScheduleMDesc As String
    Property AcCompanyEmailSettingID As String
    Property AcCompanyEmailMessageID As String
    Property Email_TO As String
    Property AcObjectID As String
    Property AcReportFormatID As String
    Property AcUserID As String
    Property AcUserName As String
    Property CompanyEmailAddress As String
    Property CompanyEmailName As String
    Property OutgoingMailServerSMTP As String
    Property OutgoingMailServerPort As Integer
    Property MailServerTimeout As Integer
    Property IsEnableAuthentication As String
    Property LoginUserName As String
    Property LoginPassword As String
    Property IsEnableSSL As String
    Property EmailSubject As String
    Property EmailMessageBodyMode As String
    Property EmailMessageBodyPlainText As String
    Property EmailMessageBodyHTML As String
    Property Email_CC As String
    Property Email_BCC As String
    Property ItemNo As Integer
    Property ItemDisplaySeq As Integer
    Property ScheduleDate As Date
    Property ScheduleDateTime As Date
    Property Report_AsAtDate As Date
    Property Report_DateFrom As Date
    Property Report_DateTo As Date
    Property ReportTitle As String
    Property ReportFormat As Byte()

    ''' <summary>
    ''' Only the exact string "Y" gives True; "y", "N" or an unset value give False.
    ''' </summary>
    Public ReadOnly Property EnableAuthentication As Boolean
        Get
            Return IsEnableAuthentication = "Y"
        End Get
    End Property

    Public ReadOnly Property EnableSSL As Boolean
        Get
            Return IsEnableSSL = "Y"
        End Get
    End Property

    Public ReadOnly Property LoginPassword_Decrypted As String
        Get
            ' Starts with the stored value so that, if decryption throws, the exception is
            ' discarded and the stored text is returned unchanged.
            Dim Decrypted As String = LoginPassword
            ' A new SmartAccSecurity instance is built from the SmartAccSecureKey values on every
            ' read of this property.
            Dim ObjScr As New SmartAccSecurity(SmartAccSecureKey.SmartTripleDesKey(), SmartAccSecureKey.SmartTripleDesIV())

            Try

                Decrypted = ObjScr.Decrypt(LoginPassword)

            Catch ex As Exception

            End Try

            Return Decrypted
        End Get
    End Property

    Public ReadOnly Property MailServerTimeout_Seconds As Integer
        Get
            ' Multiplies the stored value by 1000, so 30 becomes 30000.
            Return MailServerTimeout * 1000
        End Get
    End Property

    Public ReadOnly Property Email_CC_Formatted As String
        Get
            Return Email_CC.Replace(";", ",")
        End Get
    End Property

    Public ReadOnly Property Email_BCC_Formatted As String
        Get
            ' Same conversion as Email_CC_Formatted, so Email_BCC must be set before reading.
            Return Email_BCC.Replace(";", ",")
        End Get
    End Property

    Public ReadOnly Property Email_TO_Formatted As String
        Get
            ' Same conversion, so Email_TO must be set before reading.
            Return Email_TO.Replace(";", ",")
        End Get
    End Property

    ''' <summary>
    ''' Unlike the _Formatted properties above, this value is stored as set and not derived from
    ''' Email_TO.
    ''' </summary>
    Property Email_TO_FullList_Formatted As String

    Property FileNameAttachment As String
    Property FileNameAttachment_FullName As String
    Property FileAttachment As Byte()
    Property FileBatchID As String

End Class

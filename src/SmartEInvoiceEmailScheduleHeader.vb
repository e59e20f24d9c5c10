Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Drawing.Drawing2D
Imports System.Reflection.Emit
Imports SmartAccLibrary.SmartAcc.Security
Imports System.Runtime.InteropServices.ComTypes
Imports System.Net.Mail

''' <summary>
''' One scheduled e-invoice email job, with its recipients, mail server settings, message and
''' attachment.
''' </summary>
Public Class SmartEInvoiceEmailScheduleHeader
    ''' <summary>
    ''' Plain auto-properties with no validation; the read-only members further down compute their
    ''' values from these on every read and are never cached.
    ''' </summary>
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
    ''' <summary>
    ''' Read through Email_TO_Formatted, which replaces every semicolon with a comma.
    ''' </summary>
    Public Property Email_TO As String
    Public Property AcObjectID As String
    Public Property AcReportFormatID As String
    Public Property AcUserID As String
    Public Property AcUserName As String
    Public Property CompanyEmailAddress As String
    Public Property CompanyEmailName As String
    Public Property OutgoingMailServerSMTP As String
    Public Property OutgoingMailServerPort As Integer
    ''' <summary>
    ''' MailServerTimeout_Seconds multiplies this value by 1000.
    ''' </summary>
    Public Property MailServerTimeout As Integer
    ''' <summary>
    ''' A flag string rather than a Boolean. EnableAuthentication reads only an exact "Y" as true,
    ''' so "y" or "Yes" count as false.
    ''' </summary>
    Public Property IsEnableAuthentication As String
    Public Property LoginUserName As String
    ''' <summary>
    ''' Passed to Decrypt by LoginPassword_Decrypted. If decryption fails, this raw value is what
    ''' that property returns.
    ''' </summary>
    Public Property LoginPassword As String
    ''' <summary>
    ''' Read by EnableSSL using the same exact "Y" rule as IsEnableAuthentication.
    ''' </summary>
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


    ''' <summary>
    ''' Has no setter. To change the result, set IsEnableAuthentication.
    ''' </summary>
    Public ReadOnly Property EnableAuthentication As Boolean
        Get
            ' Only "Y" gives True. Any other value, including Nothing, gives False.
            If IsEnableAuthentication = "Y" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property EnableSSL As Boolean
        Get
            ' Only "Y" gives True. Any other value, including Nothing, gives False.
            If IsEnableSSL = "Y" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' Each read builds a new SmartAccSecurity from the SmartAccSecureKey triple DES key and IV
    ''' constants, then decrypts LoginPassword again.
    ''' </summary>
    Public ReadOnly Property LoginPassword_Decrypted As String
        Get
            Dim objSecurity As SmartAccSecurity
            Dim strDecrypted As String

            ' Set before the Try so that the Catch path still has a value to return.
            strDecrypted = LoginPassword

            objSecurity = New SmartAccLibrary.SmartAcc.Security.SmartAccSecurity(SmartAccLibrary.SmartAccSecureKey.SmartTripleDesKey, SmartAccLibrary.SmartAccSecureKey.SmartTripleDesIV)

            ' If Decrypt throws, the error is swallowed and the stored LoginPassword is returned
            ' unchanged.
            Try
                strDecrypted = objSecurity.Decrypt(LoginPassword)
            Catch exErr As Exception

            End Try

            Return strDecrypted
        End Get
    End Property
    Public ReadOnly Property MailServerTimeout_Seconds As Integer
        Get
            ' Scales the stored value by 1000, so 30 gives 30000.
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
            ' Same conversion for BCC, so Email_BCC must not be Nothing.
            Return Email_BCC.Replace(";", ",")
        End Get
    End Property
    Public ReadOnly Property Email_TO_Formatted As String
        Get
            ' Same conversion for TO, so Email_TO must not be Nothing.
            Return Email_TO.Replace(";", ",")
        End Get
    End Property
    ''' <summary>
    ''' No member of this class fills or reads this property.
    ''' </summary>
    Public Property MyCompanyEmailSetting As AcCompanyEmailSetting
    ''' <summary>
    ''' A stored value, not derived from Email_TO, Email_CC or Email_BCC, so it can differ from the
    ''' formatted properties above.
    ''' </summary>
    Public Property Email_TO_FullList_Formatted As String
    Public Property FileNameAttachment As String
    Public Property FileNameAttachment_FullName As String
    ''' <summary>
    ''' Held separately from FileNameAttachment and FileNameAttachment_FullName. Nothing in this
    ''' class keeps the name and the bytes consistent.
    ''' </summary>
    Public Property FileAttachment As Byte()

    Public Property FileBatchID As String
    Public Property EInvoiceDate As Date
    Public Property AttachmentZipFileName As String




End Class

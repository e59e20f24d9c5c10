' Stand-in for the MailBee.NET root namespace (Global, AuthenticationMethods; not available here).
' The licence key stays a plain property that the program sets: nothing checks it and none is made.
Namespace Global.MailBee

    Public NotInheritable Class [Global]
        Private Sub New()
        End Sub

        Public Shared Property LicenseKey As String
    End Class

    ''' <summary>
    ''' How an SMTP server is logged in to; None sends without logging in, SaslOAuth2 logs in with an
    ''' OAuth 2.0 access token given as the password (XOAUTH2).
    ''' </summary>
    Public Enum AuthenticationMethods
        None = 0
        SaslOAuth2 = 1
    End Enum

End Namespace

Namespace Global.MailBee.Security

    ''' <summary>
    ''' How TLS starts on the SMTP connection: UseStartTls requires STARTTLS, UseStartTlsIfSupported
    ''' uses it when the server offers it. Unset (0) means no TLS.
    ''' </summary>
    Public Enum SslStartupMode
        UseStartTls = 1
        UseStartTlsIfSupported = 2
    End Enum

End Namespace

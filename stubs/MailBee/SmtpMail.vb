' Stand-in for MailBee.NET's MailBee.SmtpMail (Smtp, SmtpServer; not available here). Send hands
' the message to MailKit's SmtpClient, on the first server added.
Imports MailBee.Mime
Imports MailBee.Security
Imports MailKit.Security

Namespace Global.MailBee.SmtpMail

    ''' <summary>The protocol of a server added with a port; the stand-in speaks SMTP.</summary>
    Public Enum SmtpServerProtocol
        Smtp = 0
    End Enum

    ''' <summary>The server answered a command with an error.</summary>
    Public Class MailBeeSmtpNegativeResponseException
        Inherits Exception

        Public Sub New(ByVal paramMessage As String, ByVal paramInner As Exception)
            MyBase.New(paramMessage, paramInner)
        End Sub
    End Class

    Public Class SmtpServer
        Friend Property Name As String
        Public Property Port As Integer = 25
        Friend Property AccountName As String
        Friend Property Password As String
        Friend Property AuthMethods As AuthenticationMethods
        ''' <summary>Milliseconds to wait for the server; 0 keeps MailKit's default.</summary>
        Public Property Timeout As Integer
        Public Property SslMode As SslStartupMode
        ' Bulk-sending settings: the stand-in sends one message per Send and keeps them as given.
        Public Property MaxConnectionCount As Integer
        Public Property PauseInterval As Integer
        Public Property MaxSendPerSessionCount As Integer
    End Class

    Public Class SmtpServerCollection
        Inherits List(Of SmtpServer)

        ''' <summary>A server that is logged in to with the account name and password.</summary>
        Public Overloads Function Add(ByVal paramName As String, ByVal paramAccountName As String, ByVal paramPassword As String) As SmtpServer
            Dim myServer As New SmtpServer With {.Name = paramName, .AccountName = paramAccountName, .Password = paramPassword}
            MyBase.Add(myServer)
            Return myServer
        End Function

        ''' <summary>A server logged in to with paramAuthMethods (SaslOAuth2: the password is an access token).</summary>
        Public Overloads Function Add(ByVal paramName As String, ByVal paramAccountName As String, ByVal paramPassword As String, ByVal paramAuthMethods As AuthenticationMethods) As SmtpServer
            Dim myServer As SmtpServer = Add(paramName, paramAccountName, paramPassword)
            myServer.AuthMethods = paramAuthMethods
            Return myServer
        End Function

        ''' <summary>
        ''' A server on that port that is sent to without logging in. paramOption (1,
        ''' SmtpServerProtocol.Smtp or AuthenticationMethods.None in the callers) is accepted.
        ''' </summary>
        Public Overloads Function Add(ByVal paramName As String, ByVal paramPort As Integer, ByVal paramOption As Integer) As SmtpServer
            Dim myServer As New SmtpServer With {.Name = paramName, .Port = paramPort}
            MyBase.Add(myServer)
            Return myServer
        End Function
    End Class

    Public Class Smtp
        Public ReadOnly Property SmtpServers As New SmtpServerCollection
        Public Property Message As New MailMessage
        ''' <summary>Kept as given: the stand-in sends on one thread.</summary>
        Public Property MaxThreadCount As Integer

        Public ReadOnly Property From As EmailAddress
            Get
                Return Message.From
            End Get
        End Property

        ''' <summary>Sends Message through the first server added.</summary>
        Public Function Send() As Boolean
            If SmtpServers.Count = 0 Then Throw New InvalidOperationException("No SMTP server was added.")
            Dim myServer As SmtpServer = SmtpServers(0)
            Dim myOptions As SecureSocketOptions = SecureSocketOptions.None
            If myServer.SslMode = SslStartupMode.UseStartTls Then myOptions = SecureSocketOptions.StartTls
            If myServer.SslMode = SslStartupMode.UseStartTlsIfSupported Then myOptions = SecureSocketOptions.StartTlsWhenAvailable
            Using myClient As New MailKit.Net.Smtp.SmtpClient()
                If myServer.Timeout > 0 Then myClient.Timeout = myServer.Timeout
                Try
                    myClient.Connect(myServer.Name, myServer.Port, myOptions)
                    If myServer.AuthMethods = AuthenticationMethods.SaslOAuth2 Then
                        myClient.Authenticate(New SaslMechanismOAuth2(myServer.AccountName, myServer.Password))
                    ElseIf Not String.IsNullOrEmpty(myServer.AccountName) Then
                        myClient.Authenticate(myServer.AccountName, If(myServer.Password, String.Empty))
                    End If
                    myClient.Send(Message.ToMimeMessage())
                    myClient.Disconnect(True)
                Catch ex As MailKit.Net.Smtp.SmtpCommandException
                    Throw New MailBeeSmtpNegativeResponseException(ex.Message, ex)
                Catch ex As MailKit.Security.AuthenticationException
                    Throw New MailBeeSmtpNegativeResponseException(ex.Message, ex)
                End Try
            End Using
            Return True
        End Function
    End Class

End Namespace

' Holds the e-invoice API credentials and endpoint settings for one store as plain strings, plus
' read-only properties that decrypt the stored client secret and turn the login option text into
' an enum.
Imports SmartAccLibrary

Public Class SmartEInvoice_API_Credentials

    Enum ClientLoginOptions
        TPS = 1
        [IS] = 2
    End Enum

    Public Sub New()

    End Sub

    Public Property AcEInvoiceStoreID As String
    Public Property AcEInvoiceStoreDesc As String
    Public Property ClientID As String
    ''' <summary>
    ''' Alias for ClientSecret_Decrypted, so each read decrypts again.
    ''' </summary>
    Public ReadOnly Property ClientSecret As String
        Get
            Return Me.ClientSecret_Decrypted()
        End Get
    End Property
    Public Property ClientSecret_Encrypted As String
    Public ReadOnly Property ClientSecret_Decrypted As String
        Get
            ' Starting from the encrypted text means a decryption failure returns that text
            ' unchanged rather than throwing, and callers cannot tell which form they received.
            Dim myReturnValue As String = Me.ClientSecret_Encrypted
            Dim mySecurity As New SmartAcc.Security.SmartAccSecurity(SmartAccSecureKey.SmartTripleDesKey(), SmartAccSecureKey.SmartTripleDesIV())

            Try
                myReturnValue = mySecurity.Decrypt(Me.ClientSecret_Encrypted)
            Catch ex As Exception
            End Try

            Return myReturnValue
        End Get
    End Property
    Public Property ClientLoginOption As String
    Public ReadOnly Property ClientLoginOptionEnum As ClientLoginOptions
        Get
            ' TPS is the default: null, empty, or any text other than "IS" or "TPS" all give TPS.
            Dim myReturnEnum As ClientLoginOptions = ClientLoginOptions.TPS

            If Not String.IsNullOrEmpty(Me.ClientLoginOption) Then
                If Me.ClientLoginOption = "IS" Then
                    myReturnEnum = ClientLoginOptions.IS
                ElseIf Me.ClientLoginOption = "TPS" Then
                    myReturnEnum = ClientLoginOptions.TPS
                End If
            End If

            Return myReturnEnum
        End Get
    End Property
    ''' <summary>
    ''' Endpoints and base URL are stored as given; nothing here joins or checks them.
    ''' </summary>
    Public Property EInvoiceVersion As String
    Public Property APIBaseUrl As String
    Public Property LoginAsTaxPayerSystemEndpoint As String
    Public Property LoginAsIntermediarySystemEndpoint As String
    Public Property GetAllDocumentTypesEndpoint As String
    Public Property GetDocumentTypeEndpoint As String
    Public Property GetDocumentTypeVersionEndpoint As String
    Public Property GetNotificationsEndpoint As String
    Public Property ValidateTaxpayerTINEndpoint As String
    Public Property SubmitDocumentsEndpoint As String
    Public Property CancelDocumentEndpoint As String
    Public Property RejectDocumentEndpoint As String
    Public Property GetRecentDocumentsEndpoint As String
    Public Property GetSubmissionEndpoint As String
    Public Property GetDocumentEndpoint As String
    Public Property GetDocumentDetailsEndpoint As String
    Public Property SearchDocumentsEndpoint As String

End Class

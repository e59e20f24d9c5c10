''' <summary>
''' Holds the settings used to call the API: user name, host, company id, endpoint and the password
''' stored in encrypted form. Reading Password decrypts Password_Encrypted on each access with the
''' library's Triple DES key and IV. If decryption throws, the stored text is returned unchanged.
''' </summary>
Public Class MyWavePowerBI_API_Credentials
    Public Property Username As String
    Public ReadOnly Property Password As String
        Get
            Return Me.Password_Decrypted
        End Get
    End Property
    Public Property Password_Encrypted As String
    Public ReadOnly Property Password_Decrypted As String
        Get
            Dim strOutput As String = Me.Password_Encrypted
            Dim SmartAccSecurity As New SmartAccLibrary.SmartAcc.Security.SmartAccSecurity(SmartAccLibrary.SmartAccSecureKey.SmartTripleDesKey, SmartAccLibrary.SmartAccSecureKey.SmartTripleDesIV)
            Try
                strOutput = SmartAccSecurity.Decrypt(Me.Password_Encrypted)
            Catch ex As Exception

            End Try

            Return strOutput
        End Get
    End Property
    Public Property Host As String
    Public Property CompanyUUID As String
    Public Property APIEndPoint As String

End Class

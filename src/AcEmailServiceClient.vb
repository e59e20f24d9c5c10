''' <summary>
''' The application a company sends mail through the mail service API with (Microsoft Graph,
''' client-credentials sign-in), loaded from AcEmailServiceClient by its ID. The secret is kept
''' encrypted and decrypted on read.
''' </summary>
Public Class AcEmailServiceClient
    Private FTenantID As String = String.Empty
    Private FClientID As String = String.Empty
    Private FClientSecretEnc As String = String.Empty

    Public ReadOnly Property TenantID As String
        Get
            Return FTenantID
        End Get
    End Property

    Public ReadOnly Property ClientID As String
        Get
            Return FClientID
        End Get
    End Property

    Public ReadOnly Property ClientSecret_Decrypted As String
        Get
            Return AcEmailOAuthToken.DoDecrypt(FClientSecretEnc)
        End Get
    End Property

    Public Sub New(ByVal paramAcEmailServiceClientID As String, ByVal paramDbConnection As SqlClient.SqlConnection)
        Dim cmd As New SymeTra("SELECT * FROM AcEmailServiceClient WHERE AcEmailServiceClientID = @AcEmailServiceClientID#s")
        cmd.SetParameter("AcEmailServiceClientID", paramAcEmailServiceClientID, True)
        Dim myDT As DataTable = cmd.ExecuteDataTable(paramDbConnection)
        If myDT.Rows.Count > 0 Then
            With myDT.Rows(0)
                FTenantID = .Item("TenantID").ToString
                FClientID = .Item("ClientID").ToString
                FClientSecretEnc = .Item("ClientSecretEnc").ToString
            End With
        End If
    End Sub
End Class

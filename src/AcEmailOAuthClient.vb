''' <summary>
''' The OAuth 2.0 application (client) a company mailbox signs in with, loaded from
''' AcEmailOAuthClient by its ID. The secret is kept encrypted and decrypted on read.
''' </summary>
Public Class AcEmailOAuthClient
    Private FClientID As String = String.Empty
    Private FClientSecretEnc As String = String.Empty

    Public ReadOnly Property ClientID As String
        Get
            Return FClientID
        End Get
    End Property

    ''' <summary>
    ''' The decrypted client secret; the stored text when it does not decrypt.
    ''' </summary>
    Public ReadOnly Property ClientSecret_Decrypted As String
        Get
            Return AcEmailOAuthToken.DoDecrypt(FClientSecretEnc)
        End Get
    End Property

    ''' <summary>
    ''' A missing row leaves every value empty.
    ''' </summary>
    Public Sub New(ByVal paramAcEmailOAuthClientID As String, ByVal paramDbConnection As SqlClient.SqlConnection)
        Dim cmd As New SymeTra("SELECT * FROM AcEmailOAuthClient WHERE AcEmailOAuthClientID = @AcEmailOAuthClientID#s")
        cmd.SetParameter("AcEmailOAuthClientID", paramAcEmailOAuthClientID, True)
        Dim myDT As DataTable = cmd.ExecuteDataTable(paramDbConnection)
        If myDT.Rows.Count > 0 Then
            With myDT.Rows(0)
                FClientID = .Item("ClientID").ToString
                FClientSecretEnc = .Item("ClientSecretEnc").ToString
            End With
        End If
    End Sub
End Class

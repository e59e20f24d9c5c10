Imports System.Data.SqlClient

''' <summary>
''' The token a company mailbox was granted when it signed in (Company Email Setting, "send a test
''' email"), loaded from AcEmailOAuthToken by its ID. Only the refresh token is kept, encrypted;
''' each send trades it for an access token.
''' </summary>
Public Class AcEmailOAuthToken
    Private FAcEmailOAuthTokenID As String = String.Empty
    Private FRefreshTokenEnc As String = String.Empty

    ''' <summary>
    ''' Empty means the mailbox has not signed in yet.
    ''' </summary>
    Public ReadOnly Property RefreshTokenEnc As String
        Get
            Return FRefreshTokenEnc
        End Get
    End Property

    Public ReadOnly Property RefreshToken_Decrypted As String
        Get
            Return DoDecrypt(FRefreshTokenEnc)
        End Get
    End Property

    Public Sub New(ByVal paramAcEmailOAuthTokenID As String, ByVal paramDbConnection As SqlConnection)
        Dim cmd As New SymeTra("SELECT * FROM AcEmailOAuthToken WHERE AcEmailOAuthTokenID = @AcEmailOAuthTokenID#s")
        cmd.SetParameter("AcEmailOAuthTokenID", paramAcEmailOAuthTokenID, True)
        Dim myDT As DataTable = cmd.ExecuteDataTable(paramDbConnection)
        If myDT.Rows.Count > 0 Then
            With myDT.Rows(0)
                FAcEmailOAuthTokenID = .Item("AcEmailOAuthTokenID").ToString
                FRefreshTokenEnc = .Item("RefreshTokenEnc").ToString
            End With
        End If
    End Sub

    ''' <summary>
    ''' Keeps a refresh token the server handed back in place of the old one, encrypted, in the row
    ''' and in this object.
    ''' </summary>
    Public Sub DoSaveRefreshToken(ByVal paramRefreshToken As String, ByVal paramDbConnection As SqlConnection)
        Dim myRefreshTokenEnc As String = New SmartAccLibrary.SmartAcc.Security.SmartAccSecurity(SmartAccLibrary.SmartAccSecureKey.SmartTripleDesKey, SmartAccLibrary.SmartAccSecureKey.SmartTripleDesIV).Encrypt(paramRefreshToken)
        Dim myWasClosed As Boolean = paramDbConnection.State = ConnectionState.Closed
        Try
            If myWasClosed Then paramDbConnection.Open()
            Using myCommand As New SqlCommand("UPDATE AcEmailOAuthToken SET RefreshTokenEnc = @RefreshTokenEnc WHERE AcEmailOAuthTokenID = @AcEmailOAuthTokenID", paramDbConnection)
                myCommand.Parameters.AddWithValue("@RefreshTokenEnc", myRefreshTokenEnc)
                myCommand.Parameters.AddWithValue("@AcEmailOAuthTokenID", FAcEmailOAuthTokenID)
                myCommand.ExecuteNonQuery()
            End Using
            FRefreshTokenEnc = myRefreshTokenEnc
        Finally
            If myWasClosed Then paramDbConnection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Decrypts a stored secret with the library's TripleDES key; the stored text when it does not
    ''' decrypt, as LoginPassword_Decrypted does.
    ''' </summary>
    Friend Shared Function DoDecrypt(ByVal paramText As String) As String
        Dim myResult As String = paramText
        Try
            myResult = New SmartAccLibrary.SmartAcc.Security.SmartAccSecurity(SmartAccLibrary.SmartAccSecureKey.SmartTripleDesKey, SmartAccLibrary.SmartAccSecureKey.SmartTripleDesIV).Decrypt(paramText)
        Catch ex As Exception
        End Try
        Return myResult
    End Function
End Class

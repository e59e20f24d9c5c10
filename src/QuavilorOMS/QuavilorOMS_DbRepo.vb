Imports System.Data.SqlClient

Namespace QuavilorOMS
Public Class QuavilorOMS_DbRepo
    Dim _sqlConn As SqlConnection
    Sub New(sqlConn As SqlConnection)
        _sqlConn = sqlConn
    End Sub

    ''' <summary>
    ''' There is no WHERE clause, so every row in AcQuavilorOMSStore receives these tokens and the
    ''' current server time. The connection must already be open.
    ''' </summary>
    Public Sub SaveToken(accessToken As String, refreshToken As String)

        Dim SQLStoreTokens As String = "
UPDATE AcQuavilorOMSStore
SET [OMSAccessToken] = @OMSAccessToken,
[OMSRefreshToken] = @OMSRefreshToken,
[TokenCreateDate] = GETDATE()
"
        Using cmdPost As New SqlCommand(SQLStoreTokens, _sqlConn)
            cmdPost.CommandType = CommandType.Text
            cmdPost.CommandTimeout = 600

            With cmdPost.Parameters
                .AddWithValue("@OMSAccessToken", accessToken)
                .AddWithValue("@OMSRefreshToken", refreshToken)
            End With
            cmdPost.ExecuteNonQuery()
        End Using
    End Sub
End Class
End Namespace

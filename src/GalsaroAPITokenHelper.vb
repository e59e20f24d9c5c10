' Looks up the Id of a user's live-environment API key by joining ApiKey to UserAuth.
Imports System.Data.SqlClient

Public Class GalsaroAPITokenHelper
    Dim _SqlConnection As SqlConnection

    Public Sub New(conn As SqlConnection)
        _SqlConnection = conn
    End Sub

    Function GetGalsaroAPITokenByUsername(username As String) As String
        Dim OMSSetting As QuavilorOMS.AcQuavilorOMSStoreSetting = QuavilorOMS.AcQuavilorOMSStoreSetting.GetSettingFromDatabase(_SqlConnection)
        Dim sql As String = " 
select Apikey.Id AS ApiKey, UserAuth.Id From dbo.ApiKey
	INNER JOIN dbo.UserAuth ON ApiKey.UserAuthId = UserAuth.id
	WHERE Username = @Username AND Environment = 'live'
"

        Dim da As New SqlDataAdapter(sql, _SqlConnection)
        ' A Nothing username is sent as an empty string, so the parameter always carries a value.
        da.SelectCommand.Parameters.AddWithValue("@Username", If(username, String.Empty))
        Dim dt As New DataTable
        da.Fill(dt)

        Dim GalsaroAPIToken As String = String.Empty

        ' When several keys match, only the first row returned is used; when none match, the empty
        ' string is returned.
        If dt.Rows.Count > 0 Then
            GalsaroAPIToken = dt.Rows(0)?("ApiKey").ToString()
        End If

        Return GalsaroAPIToken
    End Function
End Class

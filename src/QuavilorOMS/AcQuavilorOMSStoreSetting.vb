' Loads the OMS store settings from the row of AcQuavilorOMSStore marked active and copies its
' columns into a new settings object. Column names sit in private constants so the SELECT text and
' the row reads use identical names, while the refresh token and token date columns are written as
' literals in both places. Callers get Nothing when no active row exists and must check for it.
Imports System.Data.SqlClient

Namespace QuavilorOMS
''' <summary>
''' Settings of the active OMS store, read from AcQuavilorOMSStore.
''' </summary>
Public Class AcQuavilorOMSStoreSetting
    Public Property BaseUrl As String
    Public Property SendSystem As String
    Public Property AccessToken As String
    Public Property RefreshToken As String
    Public Property TokenCreateDate As Date
    Public Property OMSUsername As String
    Public Property OMSPassword As String
    Public Property OMSPlant As String
    Public Property AcStockUDGroup2ID As String
    Public Property GalsaroWebAPIUsername As String

    ''' <summary>
    ''' Each constant is used both in the SELECT list and as the DataRow key, so renaming a column
    ''' here changes both at once.
    ''' </summary>
    Private Const QUAVILOROMS_API_BASEURL_COL As String = "QuavilorOMSAPIUrl"
    Private Const QUAVILOROMS_API_SENDSYSTEM_COL As String = "OMSSendSystem"
    Private Const QUAVILOROMS_API_ACCESSTOKEN_COL As String = "OMSAccessToken"
    Private Const QUAVILOROMS_API_USERNAME_COL As String = "OMSUsername"
    Private Const QUAVILOROMS_API_PASSWORD_COL As String = "OMSPassword"
    Private Const QUAVILOROMS_API_PLANT_COL As String = "OMSPlant"
    Private Const QUAVILOROMS_API_AcStockUDGroup2ID_COL As String = "AcStockUDGroup2ID"

    Private Const QUAVILOROMS_API_GalsaroWebAPIUsername_COL As String = "GalsaroWebAPIUsername"

    Public Shared Function GetSettingFromDatabase(sqlConn As SqlConnection) As AcQuavilorOMSStoreSetting
        ' TOP 1 has no ORDER BY, so if several rows are active the server chooses which one is
        ' returned.
        Dim sql = $"
SELECT TOP 1
    [{QUAVILOROMS_API_ACCESSTOKEN_COL}]
    ,[OMSRefreshToken]
    ,[TokenCreateDate]
    ,[{QUAVILOROMS_API_BASEURL_COL}]
    ,[{QUAVILOROMS_API_SENDSYSTEM_COL}]
    ,[{QUAVILOROMS_API_USERNAME_COL}]
    ,[{QUAVILOROMS_API_PASSWORD_COL}]
    ,[{QUAVILOROMS_API_PLANT_COL}]
    ,[{QUAVILOROMS_API_AcStockUDGroup2ID_COL}]
    ,[{QUAVILOROMS_API_GalsaroWebAPIUsername_COL}]
    FROM 
    dbo.AcQuavilorOMSStore
    WHERE [IsActive] = 'Y'
"
        Dim ds As New SqlDataAdapter(sql, sqlConn)
        Dim dt As New DataTable()
        ' Fill opens the connection if it is closed and closes it again afterwards, so the caller
        ' may pass it open or closed.
        ds.Fill(dt)

        If dt.Rows.Count() < 1 Then Return Nothing
        Dim row = dt.Rows(0)

        ' ToString turns a DBNull column into an empty string, so none of these string properties
        ' end up as Nothing.
        Dim baseUrl As String = row(QUAVILOROMS_API_BASEURL_COL).ToString()
        Dim sendSystem As String = row(QUAVILOROMS_API_SENDSYSTEM_COL).ToString()
        Dim accessToken As String = row(QUAVILOROMS_API_ACCESSTOKEN_COL).ToString()
        ' A null token date is replaced with a fixed early date, so TokenCreateDate always holds a
        ' value and a missing date reads as very old.
        Dim tokenCreateDate As Date = If(IsDBNull(row("TokenCreateDate")), Convert.ToDateTime("1900-01-01"), row("TokenCreateDate"))
        Dim omsUsername As String = row(QUAVILOROMS_API_USERNAME_COL).ToString()
        Dim omsPassword As String = row(QUAVILOROMS_API_PASSWORD_COL).ToString()
        Dim omsPlant As String = row(QUAVILOROMS_API_PLANT_COL).ToString()
        Dim AcStockUDGroup2ID As String = row(QUAVILOROMS_API_AcStockUDGroup2ID_COL).ToString()
        Dim GalsaroWebAPIUsername As String = row(QUAVILOROMS_API_GalsaroWebAPIUsername_COL).ToString()

        Return New AcQuavilorOMSStoreSetting With {
            .BaseUrl = baseUrl,
            .SendSystem = sendSystem,
            .AccessToken = accessToken,
            .RefreshToken = row("OMSRefreshToken").ToString(),
            .TokenCreateDate = tokenCreateDate,
            .OMSUsername = omsUsername,
            .OMSPassword = omsPassword,
            .OMSPlant = omsPlant,
            .AcStockUDGroup2ID = AcStockUDGroup2ID,
            .GalsaroWebAPIUsername = GalsaroWebAPIUsername
        }
    End Function
End Class
End Namespace

' Holds one company's settings from dbo.AcSSOP. SelectSql builds a query that yields one row, and
' the caller runs it and passes the resulting table to FromTable. FromTable reads the IsInstalled
' and IsSaved flags first and stops early when either is 0. The retry wait is kept as an absolute
' deadline and exposed as seconds remaining, and the token is readable only through GetToken.
Imports System.Data
Imports System.Globalization

Public NotInheritable Class SmartSSOPSetting
    Public Property AcCompanyID As String = String.Empty
    Public Property IsInstalled As Boolean
    Public Property IsSaved As Boolean
    Public Property IsAllCompaniesRow As Boolean
    Public Property AcSSOPID As String = String.Empty
    Public Property IsActive As Boolean
    Public Property SSOPBaseURL As String = "https://sssop.example"
    Public Property LastStatus As String = String.Empty
    Public Property LastEnvironment As String = String.Empty
    Public Property LastDurationMs As Integer
    Public Property LastRevision As String = String.Empty
    Public Property LastCheckDate As Nullable(Of Date)
    ''' <summary>
    ''' A deadline of Date.MinValue means there is no pending wait.
    ''' </summary>
    Private FRetryUntil As Date = Date.MinValue
    Private FToken As String = String.Empty

    Public Property RetryWaitSeconds As Integer
        Get
            ' If the deadline is 2.3 seconds ahead, Ceiling gives 3. If the deadline has passed,
            ' the result is 0.
            Dim totalSeconds As Double = (FRetryUntil - Date.Now).TotalSeconds
            If totalSeconds <= 0 Then Return 0
            Return CInt(Math.Ceiling(totalSeconds))
        End Get
        Set(value As Integer)
            ' Zero or negative values clear the deadline instead of setting one in the past.
            If value > 0 Then
                FRetryUntil = Date.Now.AddSeconds(value)
            Else
                FRetryUntil = Date.MinValue
            End If
        End Set
    End Property

    Public ReadOnly Property IsGatewaySource As Boolean
        Get
            ' A row counts as a source only when it is both saved and active.
            Return IsSaved AndAlso IsActive
        End Get
    End Property

    Public Function GetToken() As String
        Return FToken
    End Function

    Public Shared Function SelectSql(paramCompanyMarker As String) As String
        ' paramCompanyMarker is pasted verbatim into the IN list, so it must be SQL text such as a
        ' parameter name. The derived table d makes the LEFT JOIN return one row even when nothing
        ' matches, which gives IsSaved = 0. The ORDER BY puts the company's own row ahead of the
        ' '*' row, so TOP (1) prefers it. RetryWaitSeconds adds 1, so a deadline 10 seconds ahead
        ' yields 11.
        Return "IF OBJECT_ID(N'dbo.AcSSOP', N'U') IS NULL " &
            "SELECT CAST(0 AS INT) AS IsInstalled " &
            "ELSE " &
            "SELECT TOP (1) CAST(1 AS INT) AS IsInstalled, " &
            "CASE WHEN s.AcSSOPID IS NULL THEN 0 ELSE 1 END AS IsSaved, " &
            "s.AcSSOPID, s.IsActive, s.SSOPBaseURL, s.SSOPToken, " &
            "s.LastStatus, s.LastEnvironment, s.LastDurationMs, s.LastRevision, s.LastCheckDate, " &
            "CASE WHEN s.RetryAfterDate > GETDATE() THEN DATEDIFF(SECOND, GETDATE(), s.RetryAfterDate) + 1 ELSE 0 END AS RetryWaitSeconds, " &
            "s.AcCompanyID AS SSOPCompanyID " &
            "FROM (SELECT 1 AS One) d " &
            "LEFT JOIN dbo.AcSSOP s ON s.AcCompanyID IN (" & paramCompanyMarker & ", N'*') " &
            "ORDER BY CASE WHEN s.AcCompanyID = N'*' THEN 1 ELSE 0 END"
    End Function

    Public Shared Function FromTable(paramCompanyID As String, paramTable As DataTable) As SmartSSOPSetting
        Dim setting = New SmartSSOPSetting()
        ' A Nothing company ID is stored as an empty string.
        setting.AcCompanyID = If(paramCompanyID, String.Empty)

        ' With no table or no rows, the defaults are returned and IsInstalled stays False.
        If paramTable Is Nothing OrElse paramTable.Rows.Count = 0 Then
            Return setting
        End If

        Dim row As DataRow = paramTable.Rows(0)
        setting.IsInstalled = (ToInt(row, "IsInstalled") = 1)
        If Not setting.IsInstalled Then Return setting

        setting.IsSaved = (ToInt(row, "IsSaved") = 1)
        ' When no row matched, the defaults are kept, including the default base URL.
        If Not setting.IsSaved Then Return setting

        setting.AcSSOPID = ToStr(row, "AcSSOPID", String.Empty)
        ' This is True only when the '*' fallback row was chosen over a company-specific one.
        setting.IsAllCompaniesRow = (ToStr(row, "SSOPCompanyID", String.Empty) = "*")
        ' Only 'Y' in any case counts as active. A missing or blank value falls back to "N", which
        ' gives False.
        setting.IsActive = String.Equals(ToStr(row, "IsActive", "N"), "Y", StringComparison.OrdinalIgnoreCase)
        ' A blank or missing URL falls back to the default address.
        setting.SSOPBaseURL = ToStr(row, "SSOPBaseURL", "https://sssop.example")
        setting.FToken = ToStr(row, "SSOPToken", String.Empty)
        setting.LastStatus = ToStr(row, "LastStatus", String.Empty)
        setting.LastEnvironment = ToStr(row, "LastEnvironment", String.Empty)
        setting.LastDurationMs = ToInt(row, "LastDurationMs")
        setting.LastRevision = ToStr(row, "LastRevision", String.Empty)

        If row.Table.Columns.Contains("LastCheckDate") AndAlso Not IsDBNull(row("LastCheckDate")) Then
            setting.LastCheckDate = Convert.ToDateTime(row("LastCheckDate"))
        End If
        ' The setter turns the seconds from the query back into a deadline on the local clock.
        setting.RetryWaitSeconds = ToInt(row, "RetryWaitSeconds")

        Return setting
    End Function

    Private Shared Function ToStr(paramRow As DataRow, paramColumn As String, paramFallback As String) As String
        If Not paramRow.Table.Columns.Contains(paramColumn) OrElse IsDBNull(paramRow(paramColumn)) Then
            Return paramFallback
        End If

        ' The value is trimmed, so text made only of whitespace also returns the fallback.
        Dim value As String = paramRow(paramColumn).ToString().Trim()
        If value = String.Empty Then Return paramFallback
        Return value
    End Function

    Private Shared Function ToInt(paramRow As DataRow, paramColumn As String) As Integer
        If Not paramRow.Table.Columns.Contains(paramColumn) OrElse IsDBNull(paramRow(paramColumn)) Then
            Return 0
        End If
        Dim parsed As Integer
        ' The value is parsed with the invariant culture. Text such as "1.0" or "abc" fails to
        ' parse and yields 0, the same result as a missing column or DBNull.
        If Integer.TryParse(paramRow(paramColumn).ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) Then
            Return parsed
        End If
        Return 0
    End Function
End Class

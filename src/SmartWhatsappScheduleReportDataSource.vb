''' <summary>
''' Plain data holder for one report data source of a schedule: its query text in DataSourceQuery,
''' DataSourceQueryRaw and DataSourceQueryPartialBinded forms, a byte-array object, and report
''' dates. ItemDisplaySeq is Decimal here but Integer in SmartWhatsappScheduleM.
''' </summary>
Public Class SmartWhatsappScheduleReportDataSource
    Public Property AcWhatsappScheduleDReportQueryID As String
    Public Property AcWhatsappScheduleMID As String
    Public Property ItemNo As Integer
    Public Property ItemDisplaySeq As Decimal
    Public Property Report_AsAtDate As Date
    Public Property Report_DateFrom As Date
    Public Property Report_DateTo As Date
    Public Property DataSourceName As String
    Public Property DataSourceQuery As String
    Public Property DataSourceQueryPartialBinded As String
    Public Property DataSourceQueryRaw As String
    Public Property DataSourceObject As Byte()
    Public Property AcCompanyID As String
End Class

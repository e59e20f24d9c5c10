''' <summary>
''' Carries a set of values as auto-implemented properties with no logic or validation, so unset
''' strings and the byte array stay Nothing, the numbers stay zero and the three dates stay
''' Date.MinValue.
''' </summary>
Public Class SmartEInvoiceEmailScheduleReportDataSource
    Public Property AcEInvoiceEmailScheduleDReportQueryID As String
    Public Property AcEInvoiceEmailScheduleMID As String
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

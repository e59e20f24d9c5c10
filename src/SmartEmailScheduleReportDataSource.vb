''' <summary>
''' One report query of an e-mail schedule (AcEmailScheduleDReportQuery), as loaded by
''' SmartEmailScheduleManager. Plain property holder, like its e-invoice twin.
''' </summary>
Public Class SmartEmailScheduleReportDataSource
    Public Property AcEmailScheduleDReportQueryID As String
    Public Property AcEmailScheduleMID As String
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

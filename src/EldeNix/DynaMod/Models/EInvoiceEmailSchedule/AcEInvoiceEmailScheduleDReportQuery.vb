' Stores one named data source for the schedule master whose AcEInvoiceEmailScheduleMID it
' carries, as three query strings and a byte array. Nothing here derives one form from another.
Namespace EldeNix.DynaMod.Models.EInvoiceEmailSchedule
Public Class AcEInvoiceEmailScheduleDReportQuery

    Public Property AcEInvoiceEmailScheduleDReportQueryID As String
    Public Property AcEInvoiceEmailScheduleMID As String

    Public Property ItemNo As Integer
    Public Property ItemDisplaySeq As Decimal

    Public Property DataSourceName As String

    Public Property DataSourceQuery As String
    Public Property DataSourceQueryPartialBinded As String
    Public Property DataSourceQueryRaw As String

    Public Property DataSourceObject As Byte()

    Public Property AcCompanyID As String
    Public Property CreateBy As String
    ''' <summary>
    ''' Unlike the detail row, CreateDate and EditDate are not Nullable, so an unset value reads as
    ''' DateTime.MinValue.
    ''' </summary>
    Public Property CreateDate As DateTime
    Public Property EditBy As String
    Public Property EditDate As DateTime
    Public Property Stamp As Integer

End Class
End Namespace

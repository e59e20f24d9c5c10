''' <summary>
''' The layout (.mrt bytes) of a scheduled report, kept as XML through GenericXmlSerializer.
''' </summary>
Public Class SerializeStiReportFormat
    Private FReportFormat As Byte()

    Public Property ReportFormat As Byte()
        Get
            Return FReportFormat
        End Get
        Set(value As Byte())
            FReportFormat = value
        End Set
    End Property
End Class

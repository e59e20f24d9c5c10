''' <summary>
''' The data of a scheduled report, kept as XML (with its schema) through GenericXmlSerializer.
''' </summary>
Public Class SerializeReportDataset
    Private FDsReport As DataSet

    Public Property DsReport As DataSet
        Get
            Return FDsReport
        End Get
        Set(value As DataSet)
            FDsReport = value
        End Set
    End Property
End Class

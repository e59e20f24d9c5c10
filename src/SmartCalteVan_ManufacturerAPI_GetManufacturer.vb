#Region "CalteVan"
''' <summary>
''' Reply of getmanufacturer: the success flag and the manufacturers.
''' </summary>
Public Class SmartCalteVan_ManufacturerAPI_GetManufacturer
    Public Property success As String
    Public Property data As List(Of SmartCalteVan_ManufacturerAPI_GetManufacturer_Details)
    Public Sub New()
    End Sub
End Class
Public Class SmartCalteVan_ManufacturerAPI_GetManufacturer_Details
    Public Property manufacturer_id As String
    Public Property name As String
    Public Property image As String
    Public Property sort_order As String
    Public Sub New()
    End Sub
End Class
''' <summary>
''' Reply of getchannel; only the success flag is read.
''' </summary>
Public Class SmartCalteVan_ChannelAPI_GetChannel
    Public Property success As String
    Public Sub New()
    End Sub
End Class
#End Region

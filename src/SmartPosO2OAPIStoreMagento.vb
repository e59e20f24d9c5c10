''' <summary>
''' Holds per-store connection settings; the manager reads PosAPIUrl and PosAPIKey from it.
''' </summary>
Public Class SmartPosO2OAPIStoreMagento
    Public Property AcMagentoStoreID As String
    Public Property StoreLocationID As String
    Public Property AcLocationID As String
    Public Property PosAPIUrl As String
    Public Property PosAPIKey As String

End Class

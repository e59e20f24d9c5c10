' Inherited status fields plus an OrderDetailData payload in data.
Namespace TikTokV2.POCO
Public Class GetOrderDetail_ResponseParam
    Inherits BaseResponsePOCO

    Public Property data As OrderDetailData

End Class
End Namespace

Namespace SmartShopee.V2.POCO
''' <summary>
''' Reply of the company server's partner key request; the payload fields arrive encrypted.
''' </summary>
Public Class Authorization_GetPartnerKey_Response
    Public Property payload As PartnerKeyPayload
End Class
End Namespace

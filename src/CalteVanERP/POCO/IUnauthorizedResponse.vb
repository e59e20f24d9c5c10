' A contract for an unauthorized response that carries only a Message string.
Namespace CalteVanERP.POCO
Public Interface IUnauthorizedResponse
    Property Message As String
End Interface

End Namespace

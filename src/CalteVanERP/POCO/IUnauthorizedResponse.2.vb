' Contract with a single read-write Message string property.
Namespace CalteVanERP.POCO

Public Interface IUnauthorizedResponse

    Property Message As String
End Interface

End Namespace

''' <summary>
''' Holds the JSON media-type string under a BILLX_ prefixed name.
''' </summary>
Module BillXHttpContentTypeString
    Public Const BILLX_APPLICATION_JSON As String = "application/json"

End Module

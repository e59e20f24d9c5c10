''' <summary>
''' The JSON media type as a constant for BILLX_-prefixed request code.
''' </summary>
Module BillXHttpContentTypeString
    Public Const BILLX_APPLICATION_JSON As String = "application/json"
End Module

''' <summary>
''' The JSON media type as a constant, equal to the BILLX_ copy.
''' </summary>
Module HttpContentTypeString
    Public Const APPLICATION_JSON As String = "application/json"
End Module

''' <summary>
''' Holds the standard JSON media-type string as a shared constant.
''' </summary>
Module HttpContentTypeString
    Public Const APPLICATION_JSON As String = "application/json"

End Module

''' <summary>
''' The POST and GET verb names as constants, equal to the BILLX_ module.
''' </summary>
Module HttpMethodString
    Public Const HTTP_POST As String = "POST"
    Public Const HTTP_GET As String = "GET"
End Module

''' <summary>
''' The HTTP verb names POST and GET as BILLX_-prefixed string constants.
''' </summary>
Module BillXHttpMethodString
    Public Const BILLX_HTTP_POST As String = "POST"
    Public Const BILLX_HTTP_GET As String = "GET"
End Module

''' <summary>
''' Holds the POST and GET verb strings under BILLX_ prefixed names.
''' </summary>
Module BillXHttpMethodString
    Public Const BILLX_HTTP_POST As String = "POST"
    Public Const BILLX_HTTP_GET As String = "GET"

End Module

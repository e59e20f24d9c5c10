''' <summary>
''' Holds the uppercase HTTP verb strings for POST and GET.
''' </summary>
Module HttpMethodString
    Public Const HTTP_POST As String = "POST"
    Public Const HTTP_GET As String = "GET"

End Module

Namespace CalteVanERP.POCO
    ''' <summary>
    ''' Reply of a customer lookup by ID.
    ''' </summary>
    Public Class GetCustomerByID_ResponseParam
        Inherits BaseResponsePOCO
    End Class

    ''' <summary>
    ''' Reply of a page of the customer list.
    ''' </summary>
    Public Class GetCustomerList_ResponseParam
        Inherits BaseResponsePOCO
    End Class

    ''' <summary>
    ''' Optional filters of the customer list; a filter left Nothing is sent empty.
    ''' </summary>
    Public Class GetCustomerList_OptionalRequestParam
        Public Property name As String
        Public Property email As String
        Public Property phone As String
    End Class
End Namespace

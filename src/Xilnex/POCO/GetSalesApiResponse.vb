' Typed result of the sales fetch, adding a data payload to whatever BaseResponse carries.
Namespace Xilnex.POCO

    Public Class GetSalesApiResponse
        Inherits BaseResponse
        Public Property data As Data
    End Class

End Namespace

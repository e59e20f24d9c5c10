Imports System.Text

Namespace QuavilorOMS
Public Class QuavilorOMSAPI_ExceptionHandle
    ''' <summary>
    ''' Only the outer message is recorded, and inner exception messages are not appended.
    ''' </summary>
    Public Shared Sub HandleAggregateException(StringBuilderSb As StringBuilder, aggre As AggregateException)
        ' Log error message to String Builder
        ' To be stored as error log
        StringBuilderSb.AppendLine(aggre.Message)
    End Sub
End Class
End Namespace

''' <summary>
''' Error body of a Lazada call ({type, code, message, request_id, detail}). SmartLazadaOPManager
''' treats a reply with a message as an error; it also fills Message and Type itself when a call
''' throws.
''' </summary>
Public Class SmartLazadaOP_ErrorResponse
    Property Type As String
    Property Message As String
    ''' <summary>
    ''' One entry per rejected field, e.g. {field:"SkuId", value:"123", message:"..."}.
    ''' </summary>
    Property Detail As List(Of ErrorDetail)
End Class

Public Class ErrorDetail
    Property Field As String
    Property Message As String
    Property Value As String
End Class

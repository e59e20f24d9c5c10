''' <summary>
''' Holds a login response: code, request ID, and a nested result created up front, so Result is
''' never Nothing after construction.
''' </summary>
Public Class SmartLazadaOP_DataMoatAPI_Login
    Public Property Result As SmartLazadaOP_DataMoatAPI_Login_Result = New SmartLazadaOP_DataMoatAPI_Login_Result
    Public Property Code As String
    Public Property Request_ID As String
End Class

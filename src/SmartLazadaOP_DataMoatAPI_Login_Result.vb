''' <summary>
''' Holds a login result's message and success flag, both kept as strings.
''' </summary>
Public Class SmartLazadaOP_DataMoatAPI_Login_Result
    Public Property Msg As String
    Public Property Success As String

End Class

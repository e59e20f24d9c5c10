''' <summary>
''' Models an API reply with a status code, an entity string, a success flag and messages. The
''' messages are split into global and field lists, which start empty instead of Nothing.
''' </summary>
Public Class ALROVIK_API_Response
    Public Property statusCode As String
    Public Property entity As String
    Public Property messages As ALROVIK_API_Response_Messages = New ALROVIK_API_Response_Messages
    Public Property success As Boolean

End Class

Public Class ALROVIK_API_Response_Messages
    Public Property globals As New List(Of ALROVIK_API_Response_Messages_Globals)
    Public Property fields As New List(Of ALROVIK_API_Response_Messages_Fields)

End Class

Public Class ALROVIK_API_Response_Messages_Fields
    Public Property id As String
    Public Property message As String

End Class

Public Class ALROVIK_API_Response_Messages_Globals


End Class

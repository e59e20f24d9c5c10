''' <summary>
''' Holds a username and password pair as two plain read-write strings, each Nothing until set, with
''' no validation or transformation on get or set.
''' </summary>
Public Class ALROVIK_GetAccessToken

    Private _username As String
    Private _password As String

    Public Property username() As String
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property

    Public Property password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

End Class

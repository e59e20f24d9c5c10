''' <summary>
''' Holds the request fields for the login call: an operation name, a caller identity and the
''' credentials. Construction presets all four, so a new instance can be sent as it is and callers
''' override only what differs.
''' </summary>
Public Class SmartINCardMerchant_LoginAPI_Params
    Private _Command As String
    Public Property Command() As String
        Get
            Return _Command
        End Get
        Set(ByVal value As String)
            _Command = value
        End Set
    End Property

    Private _WhoAmI As String
    Public Property WhoAmI() As String
        Get
            Return _WhoAmI
        End Get
        Set(ByVal value As String)
            _WhoAmI = value
        End Set
    End Property

    Private _Username As String
    Public Property Username() As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            _Username = value
        End Set
    End Property

    Private _Password As String
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here checks the values, and any property can be reassigned after construction.
    ''' </summary>
    Public Sub New()
        Command = "login"
        WhoAmI = "DYNAMOD"
        Username = "merchantadmin"
        Password = "YOUR_PASSWORD"
    End Sub

End Class

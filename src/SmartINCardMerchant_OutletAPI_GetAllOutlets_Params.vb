''' <summary>
''' Holds the request fields for listing all outlets. It repeats the login request's identity fields
''' but carries a session code in place of the password.
''' </summary>
Public Class SmartINCardMerchant_OutletAPI_GetAllOutlets_Params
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

    ''' <summary>
    ''' The constructor does not set this, so it is Nothing until the caller supplies a session
    ''' code, such as the one from a login reply.
    ''' </summary>
    Private _SessionCode As String
    Public Property SessionCode() As String
        Get
            Return _SessionCode
        End Get
        Set(ByVal value As String)
            _SessionCode = value
        End Set
    End Property

    Public Sub New()
        Command = "getalloutlets"
        WhoAmI = "DYNAMOD"
        Username = "merchantadmin"
    End Sub
End Class

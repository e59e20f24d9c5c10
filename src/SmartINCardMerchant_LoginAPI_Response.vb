''' <summary>
''' Receives the login call's reply: status code, status text and message, the echoed username,
''' command and identity, a last-updated time, an API version string and the session code. There is
''' no constructor, so every String property stays Nothing until the deserializer or a caller sets
''' it.
''' </summary>
Public Class SmartINCardMerchant_LoginAPI_Response

    Private _StatusCode As String
    Public Property StatusCode() As String
        Get
            Return _StatusCode
        End Get
        Set(ByVal value As String)
            _StatusCode = value
        End Set
    End Property

    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property

    Private _StatusMsg As String
    Public Property StatusMsg() As String
        Get
            Return _StatusMsg
        End Get
        Set(ByVal value As String)
            _StatusMsg = value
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
    ''' Date is a value type, so this is never Nothing. If the reply omits it, it keeps the default
    ''' of 1 January 0001, so test for that before using it.
    ''' </summary>
    Private _LastUpdated As Date
    Public Property LastUpdated() As Date
        Get
            Return _LastUpdated
        End Get
        Set(ByVal value As Date)
            _LastUpdated = value
        End Set
    End Property

    ''' <summary>
    ''' The outlet-listing request class has a SessionCode of the same type, so the value read here
    ''' can be copied straight into it.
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


    Private _apiVersion As String
    Public Property apiVersion() As String
        Get
            Return _apiVersion
        End Get
        Set(ByVal value As String)
            _apiVersion = value
        End Set
    End Property

End Class

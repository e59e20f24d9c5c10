' Request and response shapes for an access-token call. The request carries the secret key, store
' email and partner token. The response inherits the shared reply fields and wraps the token in a
' nested ResponseResult. Because of the attached converter, an array-valued "response" comes back
' as Nothing, so callers must check response before reading access_token.
Imports System.Text.UTF8Encoding
Imports System.Text.Encoding
Imports System.Web
Imports Newtonsoft.Json

Namespace CalteVanERP.POCO
    Public Class GetAccessToken_RequestParam

#Region "Properties"

        ''' <summary>
        ''' The lowercase names are serialized as written, so they double as the JSON keys of the
        ''' request body.
        ''' </summary>
        Public Property secretKey As String
            Get
                Return _secretKey
            End Get
            Set(value As String)
                _secretKey = value
            End Set
        End Property
        Private _secretKey As String
        Public Property storeEmail As String
            Get
                Return _storeEmail
            End Get
            Set(value As String)
                _storeEmail = value
            End Set
        End Property
        Private _storeEmail As String
        Public Property partnerToken As String
            Get
                Return _partnerToken
            End Get
            Set(value As String)
                _partnerToken = value
            End Set
        End Property
        Private _partnerToken As String

#End Region

    End Class

    Public Class GetAccessToken_ResponseParam
        Inherits BaseResponsePOCO

#Region "Properties"

        ''' <summary>
        ''' The converter turns {"response": []} into Nothing, while {"response": {"access_token":
        ''' "abc"}} gives a new ResponseResult whose access_token is "abc".
        ''' </summary>
        <JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of ResponseResult)))>
        Public Property response As ResponseResult
            Get
                Return _response
            End Get
            Set(value As ResponseResult)
                _response = value
            End Set
        End Property
        Private _response As ResponseResult

#End Region

#Region "Override Members"

#End Region

        ''' <summary>
        ''' The converter builds this type through its implicit parameterless constructor and then
        ''' fills it from the token.
        ''' </summary>
        Public Class ResponseResult

#Region "Properties"
            Public Property access_token As String
                Get
                    Return _access_token
                End Get
                Set(value As String)
                    _access_token = value
                End Set
            End Property
            Private _access_token As String
#End Region

        End Class
    End Class

End Namespace

' Base class for response objects that carry the shared reply fields: a code, an error list, a
' message and the raw JSON text. Message implements IUnauthorizedResponse, so any derived response
' can be handled through that interface.
Imports System.Text.UTF8Encoding
Imports System.Text.Encoding
Imports System.Web
Imports Newtonsoft.Json

Namespace CalteVanERP.POCO
    Public MustInherit Class BaseResponsePOCO
        Implements IUnauthorizedResponse
#Region "Properties"
        Public Property code As String
        ''' <summary>
        ''' The JSON key "error" is bound here because the property is named _error rather than
        ''' error.
        ''' </summary>
        <JsonProperty(PropertyName:="error")>
        Public Property _error As String()
            Get
                Return __error
            End Get
            Set(value As String())
                __error = value
            End Set
        End Property
        Private __error As String()
        ''' <summary>
        ''' Implementing the interface member lets code that only knows IUnauthorizedResponse read
        ''' and set this message.
        ''' </summary>
        Public Property Message As String Implements IUnauthorizedResponse.Message
            Get
                Return _Message
            End Get
            Set(value As String)
                _Message = value
            End Set
        End Property
        Private _Message As String
        ''' <summary>
        ''' JSONResult has no JsonProperty attribute, so Newtonsoft binds it only from a JSON key
        ''' with the same name.
        ''' </summary>
        Public Property JSONResult As String
            Get
                Return _JSONResult
            End Get
            Set(value As String)
                _JSONResult = value
            End Set
        End Property
        Private _JSONResult As String

#End Region

    End Class
End Namespace

' Wraps calls to a remote API: each public method builds a fresh service object from the stored
' base URL (and, for uploads, the stored bearer token), calls its DoAPIRequest and returns the
' typed result. Every constructor chains down to the private one, so creating any instance first
' forces TLS 1.2. GetAPIAuthentication uses only the URL and the given credentials. The upload
' methods pass on the token from the two-argument constructor; an instance built with the URL
' alone keeps it as Nothing.
Imports System.Net

Public Class GivadoAPIManager
    Private _BearerToken As String
    Private _ApiUrl As String
    ''' <summary>
    ''' Assigning ServicePointManager.SecurityProtocol replaces the process-wide setting, so it
    ''' affects every later connection in the application, not only those made here.
    ''' </summary>
    Private Sub New()
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
    End Sub

    Public Sub New(ApiUrl As String)
        Me.New()
        _ApiUrl = ApiUrl
    End Sub
    Public Sub New(ApiUrl As String, BearerToken As String)
        Me.New(ApiUrl)
        _BearerToken = BearerToken
    End Sub
    Public Function GetAPIAuthentication(username As String, password As String) As POST_ApiAuthentication_Result
        Dim wsApi As New AuthenticationAPIService(_ApiUrl, username, password)
        Dim result As POST_ApiAuthentication_Result = Nothing

        Try
            result = wsApi.DoAPIRequest()
        Catch ex As WebException
            Throw ex
        End Try

        Return result
    End Function

    ''' <summary>
    ''' paramMyJsonResult is ByRef, so whatever DoAPIRequest assigns to it reaches the caller
    ''' alongside the parsed result.
    ''' </summary>
    Public Function UploadProduct(bodyRequest As POST_ApiUploadProduct_Request, ByRef paramMyJsonResult As String) As POST_Upload_Result
        Dim wsApi As New UploadProductAPIService(_ApiUrl, _BearerToken)
        Dim result As POST_Upload_Result = Nothing

        Try
            result = wsApi.DoAPIRequest(bodyRequest, paramMyJsonResult)
        Catch ex As WebException
            Throw ex
        Catch ex2 As Exception
            Throw ex2
        End Try

        Return result
    End Function
    Public Function UploadProductPrice(bodyRequest As POST_ApiUploadProductPrice_Request, ByRef paramMyJsonResult As String) As POST_Upload_Result
        Dim wsApi As New UploadProductPriceAPIService(_ApiUrl, _BearerToken)
        Dim result As POST_Upload_Result = Nothing

        Try
            result = wsApi.DoAPIRequest(bodyRequest, paramMyJsonResult)
        Catch ex As WebException
            Throw ex
        Catch ex2 As Exception
            Throw ex2
        End Try

        Return result
    End Function
    ''' <summary>
    ''' Unlike the other uploads, quantities go out as a list of requests in a single call.
    ''' </summary>
    Public Function UploadProductQuantity(bodyRequest As List(Of POST_ApiUploadProductQuantity_Request), ByRef paramMyJsonResult As String) As POST_Upload_Result
        Dim wsApi As New UploadProductQuantityAPIService(_ApiUrl, _BearerToken)
        Dim result As POST_Upload_Result = Nothing

        Try
            result = wsApi.DoAPIRequest(bodyRequest, paramMyJsonResult)
        Catch ex As WebException
            Throw ex
        Catch ex2 As Exception
            Throw ex2
        End Try

        Return result
    End Function

End Class

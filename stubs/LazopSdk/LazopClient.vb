' Stands in for the Lazada Open Platform SDK (Lazop.Api: LazopClient, ILazopClient, LazopRequest,
' LazopResponse). It sends a request signed the Lazada way (HMAC-SHA256 over the API path and the
' sorted parameters) with HttpClient and hands back the JSON reply.
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports Newtonsoft.Json.Linq

Namespace Global.Lazop.Api

    Public Interface ILazopClient
        Function Execute(paramRequest As LazopRequest) As LazopResponse
    End Interface

    Public Class LazopRequest
        Friend FApiName As String = String.Empty
        Friend ReadOnly FApiParameters As New Dictionary(Of String, String)

        Public Sub SetApiName(paramApiName As String)
            FApiName = paramApiName
        End Sub

        Public Sub AddApiParameter(paramKey As String, paramValue As String)
            FApiParameters(paramKey) = paramValue
        End Sub
    End Class

    Public Class LazopResponse
        Public Property Body As String
        Friend Property Code As String

        ''' <summary>
        ''' Lazada answers code "0" on success and an error code otherwise.
        ''' </summary>
        Public Function IsError() As Boolean
            Return Not String.IsNullOrEmpty(Code) AndAlso Code <> "0"
        End Function
    End Class

    Public Class LazopClient
        Implements ILazopClient

        Private Shared ReadOnly FHttpClient As New HttpClient()
        Private ReadOnly FServerUrl As String
        Private ReadOnly FAppKey As String
        Private ReadOnly FAppSecret As String

        ''' <summary>
        ''' paramServerUrl is the REST base (for example .../rest) or the API's own URL; any query
        ''' string on it is dropped, as the client signs and sends its own parameters.
        ''' </summary>
        Public Sub New(paramServerUrl As String, paramAppKey As String, paramAppSecret As String)
            Dim myQueryStart As Integer = paramServerUrl.IndexOf("?"c)
            FServerUrl = If(myQueryStart >= 0, paramServerUrl.Substring(0, myQueryStart), paramServerUrl)
            FAppKey = paramAppKey
            FAppSecret = paramAppSecret
        End Sub

        Public Function Execute(paramRequest As LazopRequest) As LazopResponse Implements ILazopClient.Execute
            Dim myParams As New SortedDictionary(Of String, String)(StringComparer.Ordinal)
            For Each myPair In paramRequest.FApiParameters
                myParams(myPair.Key) = myPair.Value
            Next
            myParams("app_key") = FAppKey
            myParams("timestamp") = DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString()
            myParams("sign_method") = "sha256"

            Dim mySignText As New StringBuilder(paramRequest.FApiName)
            For Each myPair In myParams
                If Not String.IsNullOrEmpty(myPair.Key) AndAlso Not String.IsNullOrEmpty(myPair.Value) Then
                    mySignText.Append(myPair.Key).Append(myPair.Value)
                End If
            Next
            Using myHmac As New HMACSHA256(Encoding.UTF8.GetBytes(FAppSecret))
                Dim myHash As Byte() = myHmac.ComputeHash(Encoding.UTF8.GetBytes(mySignText.ToString()))
                myParams("sign") = String.Concat(myHash.Select(Function(b) b.ToString("X2")))
            End Using

            Dim myUrl As String = FServerUrl
            If Not myUrl.EndsWith(paramRequest.FApiName, StringComparison.Ordinal) Then
                myUrl = myUrl.TrimEnd("/"c) & paramRequest.FApiName
            End If

            Using myContent As New FormUrlEncodedContent(myParams)
                Dim myReply As HttpResponseMessage = FHttpClient.PostAsync(myUrl, myContent).GetAwaiter().GetResult()
                Dim myResponse As New LazopResponse With {.Body = myReply.Content.ReadAsStringAsync().GetAwaiter().GetResult()}
                Try
                    myResponse.Code = CStr(JObject.Parse(myResponse.Body)("code"))
                Catch ex As Exception
                    ' A reply that is not JSON counts as an error with the HTTP status as its code.
                    myResponse.Code = CInt(myReply.StatusCode).ToString()
                End Try
                Return myResponse
            End Using
        End Function
    End Class

End Namespace

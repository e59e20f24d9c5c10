Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Threading

''' <summary>
''' One request the local web server received: method, path, decoded query, headers and body.
''' </summary>
Friend NotInheritable Class LocalHttpRequest
    Public Property Method As String
    Public Property Path As String
    Public Property Query As NameValueCollection
    Public Property Headers As NameValueCollection
    Public Property Body As String
End Class

''' <summary>
''' A tiny web server on http://localhost:(free port) for the marketplace tests: it records each
''' request and answers with the status and body the test's handler gives for it.
''' </summary>
Friend NotInheritable Class LocalHttpServer
    Implements IDisposable

    Private ReadOnly FListener As New HttpListener
    Private ReadOnly FHandler As Func(Of LocalHttpRequest, Tuple(Of Integer, String))
    Private ReadOnly FThread As Thread
    Private ReadOnly FRequests As New List(Of LocalHttpRequest)

    ''' <summary>http://localhost:port, without a trailing slash.</summary>
    Public ReadOnly Property BaseUrl As String

    Public ReadOnly Property Requests As List(Of LocalHttpRequest)
        Get
            SyncLock FRequests
                Return New List(Of LocalHttpRequest)(FRequests)
            End SyncLock
        End Get
    End Property

    Public Sub New(paramHandler As Func(Of LocalHttpRequest, Tuple(Of Integer, String)))
        FHandler = paramHandler
        Dim myPortFinder As New TcpListener(IPAddress.Loopback, 0)
        myPortFinder.Start()
        Dim intPort As Integer = CType(myPortFinder.LocalEndpoint, IPEndPoint).Port
        myPortFinder.Stop()
        BaseUrl = "http://localhost:" & intPort
        FListener.Prefixes.Add(BaseUrl & "/")
        FListener.Start()
        FThread = New Thread(AddressOf DoServe) With {.IsBackground = True}
        FThread.Start()
    End Sub

    ''' <summary>A reply of status 200 with a JSON body.</summary>
    Public Shared Function Ok(paramBody As String) As Tuple(Of Integer, String)
        Return Tuple.Create(200, paramBody)
    End Function

    Private Sub DoServe()
        While FListener.IsListening
            Dim myContext As HttpListenerContext
            Try
                myContext = FListener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim myRequest As New LocalHttpRequest With {
                .Method = myContext.Request.HttpMethod,
                .Path = myContext.Request.Url.AbsolutePath,
                .Query = myContext.Request.QueryString,
                .Headers = myContext.Request.Headers}
            Using myReader As New StreamReader(myContext.Request.InputStream, myContext.Request.ContentEncoding)
                myRequest.Body = myReader.ReadToEnd()
            End Using
            SyncLock FRequests
                FRequests.Add(myRequest)
            End SyncLock
            Dim myReply As Tuple(Of Integer, String)
            Try
                myReply = FHandler(myRequest)
            Catch ex As Exception
                myReply = Tuple.Create(599, ex.Message)
            End Try
            Dim bytBody As Byte() = System.Text.Encoding.UTF8.GetBytes(myReply.Item2)
            myContext.Response.StatusCode = myReply.Item1
            ' A 401 asks for Basic credentials, which a client holding only a CredentialCache waits for.
            If myReply.Item1 = 401 Then myContext.Response.AddHeader("WWW-Authenticate", "Basic realm=""local""")
            myContext.Response.ContentType = "application/json"
            myContext.Response.ContentLength64 = bytBody.Length
            myContext.Response.OutputStream.Write(bytBody, 0, bytBody.Length)
            myContext.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        FListener.Close()
    End Sub
End Class

''' <summary>
''' Sends the WebRequests that the program makes to a fixed API host (a constant in its code) to
''' the local web server instead, keeping path and query.
''' </summary>
Friend NotInheritable Class LocalWebRequestRedirect
    Implements IWebRequestCreate

    Private Shared ReadOnly FTargets As New Dictionary(Of String, String)
    Private ReadOnly FPrefix As String

    Private Sub New(paramPrefix As String)
        FPrefix = paramPrefix
    End Sub

    Public Shared Sub Redirect(paramPrefix As String, paramTargetBaseUrl As String)
        SyncLock FTargets
            If Not FTargets.ContainsKey(paramPrefix) Then WebRequest.RegisterPrefix(paramPrefix, New LocalWebRequestRedirect(paramPrefix))
            FTargets(paramPrefix) = paramTargetBaseUrl
        End SyncLock
    End Sub

    Public Function Create(paramUri As Uri) As WebRequest Implements IWebRequestCreate.Create
        SyncLock FTargets
            Dim myRequest As HttpWebRequest = WebRequest.CreateHttp(FTargets(FPrefix) & paramUri.PathAndQuery)
            ' Mono sends a POST without a body with no Content-Length, which HttpListener refuses
            ' (411); a body the program writes sets its own length.
            myRequest.ContentLength = 0
            Return myRequest
        End SyncLock
    End Function
End Class

Friend Module MarketplaceTestData

    ''' <summary>
    ''' One store row with the given columns and values (name, value, name, value, ...), as the
    ''' jobs read it from their Ac...Store table.
    ''' </summary>
    Public Function NewStoreRow(ParamArray paramNamesAndValues As Object()) As DataRow
        Dim dtStore As New DataTable
        For i As Integer = 0 To paramNamesAndValues.Length - 1 Step 2
            dtStore.Columns.Add(CStr(paramNamesAndValues(i)), paramNamesAndValues(i + 1).GetType())
        Next
        Dim drStore As DataRow = dtStore.NewRow()
        For i As Integer = 0 To paramNamesAndValues.Length - 1 Step 2
            drStore(CStr(paramNamesAndValues(i))) = paramNamesAndValues(i + 1)
        Next
        dtStore.Rows.Add(drStore)
        Return drStore
    End Function

    ''' <summary>
    ''' A manager whose constructor only reads the access token from the company database: made
    ''' without running it, so the test sets the token and URL the constructor would have set.
    ''' </summary>
    Public Function NewWithoutDatabase(Of T)() As T
        Return CType(FormatterServices.GetUninitializedObject(GetType(T)), T)
    End Function

    ''' <summary>Lower-case hex HMAC-SHA256 of paramText keyed with paramKey (UTF-8).</summary>
    Public Function HmacHex(paramKey As String, paramText As String) As String
        Using myHmac As New System.Security.Cryptography.HMACSHA256(System.Text.Encoding.UTF8.GetBytes(paramKey))
            Return BitConverter.ToString(myHmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(paramText))).Replace("-", String.Empty).ToLowerInvariant()
        End Using
    End Function

End Module

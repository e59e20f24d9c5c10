Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Net
Imports System.Runtime.Serialization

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
''' request and answers with the status and body the test's handler gives for it. It serves
''' through JobHttpSink's blocking sockets.
''' </summary>
Friend NotInheritable Class LocalHttpServer
    Implements IDisposable

    Private ReadOnly FSink As JobHttpSink
    Private ReadOnly FHandler As Func(Of LocalHttpRequest, Tuple(Of Integer, String))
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
        FSink = New JobHttpSink(AddressOf DoAnswer)
        BaseUrl = FSink.BaseUrl.TrimEnd("/"c)
    End Sub

    ''' <summary>A reply of status 200 with a JSON body.</summary>
    Public Shared Function Ok(paramBody As String) As Tuple(Of Integer, String)
        Return Tuple.Create(200, paramBody)
    End Function

    ''' <summary>
    ''' Splits the sink's request text ("METHOD target", the header lines, a blank line, the body)
    ''' into method, path, decoded query, headers and body, and asks the handler for the reply.
    ''' </summary>
    Private Function DoAnswer(paramRequest As String) As Tuple(Of Integer, String)
        Dim strLines As String() = paramRequest.Substring(0, paramRequest.IndexOf(vbLf & vbLf, StringComparison.Ordinal)).Split(CChar(vbLf))
        Dim strTarget As String = strLines(0).Split(" "c)(1)
        Dim intQuery As Integer = strTarget.IndexOf("?"c)
        Dim myRequest As New LocalHttpRequest With {
            .Method = strLines(0).Split(" "c)(0),
            .Path = If(intQuery < 0, strTarget, strTarget.Substring(0, intQuery)),
            .Query = New NameValueCollection(StringComparer.OrdinalIgnoreCase),
            .Headers = New NameValueCollection(StringComparer.OrdinalIgnoreCase),
            .Body = JobHttpSink.BodyOf(paramRequest)}
        If intQuery >= 0 Then
            For Each strPair As String In strTarget.Substring(intQuery + 1).Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim strParts As String() = strPair.Split({"="c}, 2)
                myRequest.Query.Add(WebUtility.UrlDecode(strParts(0)), WebUtility.UrlDecode(If(strParts.Length > 1, strParts(1), String.Empty)))
            Next
        End If
        For Each strHeader As String In strLines.Skip(1)
            Dim intColon As Integer = strHeader.IndexOf(":"c)
            myRequest.Headers.Add(strHeader.Substring(0, intColon), strHeader.Substring(intColon + 1).Trim())
        Next
        SyncLock FRequests
            FRequests.Add(myRequest)
        End SyncLock
        Try
            Return FHandler(myRequest)
        Catch ex As Exception
            Return Tuple.Create(599, ex.Message)
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        FSink.Dispose()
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
            ' A POST without a body is sent with Content-Length 0; a body the program writes sets
            ' its own length.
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

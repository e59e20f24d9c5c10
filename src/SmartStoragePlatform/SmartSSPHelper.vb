' REST client of the Smart Storage Platform, used by SmartSSPUploadHelper.
' The platform's endpoint paths are not written anywhere in the program; the paths below follow
' the callers' names (method names, DTO names and comments in SmartSSPUploadHelper.vb and
' SmartSSPApiModels.vb), all relative to baseUrl + apiPath:
'   POST auth/login                         {email, password}            -> SspLoginInfo
'   GET  file-entries/{id}                                               -> SspFileEntry
'   POST folders                            {name, parentID}             -> SspFileEntry
'   POST uploads                            multipart: file, parentID, duplicateAction, uploadType -> SspFileEntry
'   POST file-entries/delete                {entryIDs, deleteForever}
'   POST file-entries/sync-info             {entryIDs}                   -> [SspSyncEntryState]
'   POST file-entries/duplicates            {fileNames, parentID}        -> [SspDuplicateInfo]
'   POST/PUT file-entries/{id}/shareable-link {allowDownload, allowDirect} -> SspShareLink
' Reply objects carry the DTO property names (matched without regard to case); an error reply
' carries its text in "message". The browser links (private file, direct file) sit on baseUrl
' under the same names.
Imports System.Globalization
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace SmartStoragePlatform

    ''' <summary>
    ''' HTTP client of one Smart Storage Platform store. Calls go with the store's bearer token;
    ''' without a token, or when a call answers 401, it logs in with the store's e-mail and
    ''' password and sets TokenChanged so the caller saves the new token. A non-success answer
    ''' throws SmartSSPApiException, a call that runs past the timeout SmartSSPTimeoutException.
    ''' </summary>
    Public Class SmartSSPHelper
        Implements IDisposable

        Private ReadOnly FHttp As HttpClient
        Private ReadOnly FBaseUrl As String
        Private ReadOnly FApiUrl As String
        Private ReadOnly FEmail As String
        Private ReadOnly FPassword As String
        Private ReadOnly FTimeoutSeconds As Integer
        Private FAccessToken As String
        Private FAccessTokenID As String
        Private FTokenChanged As Boolean

        ''' <summary>True once a login has given a new token; the caller clears it after saving.</summary>
        Public Property TokenChanged As Boolean
            Get
                Return FTokenChanged
            End Get
            Set(value As Boolean)
                FTokenChanged = value
            End Set
        End Property

        Public ReadOnly Property AccessToken As String
            Get
                Return FAccessToken
            End Get
        End Property

        Public ReadOnly Property AccessTokenID As String
            Get
                Return FAccessTokenID
            End Get
        End Property

        Public Sub New(paramBaseUrl As String, paramApiPath As String, paramEmail As String, paramPassword As String,
                paramAccessToken As String, paramAccessTokenID As String, paramTimeoutSeconds As Integer)
            FBaseUrl = If(paramBaseUrl, String.Empty).Trim().TrimEnd("/"c)
            Dim strApiPath As String = If(paramApiPath, String.Empty).Trim().Trim("/"c)
            FApiUrl = If(strApiPath.Length = 0, FBaseUrl, FBaseUrl & "/" & strApiPath)
            FEmail = If(paramEmail, String.Empty)
            FPassword = If(paramPassword, String.Empty)
            FAccessToken = If(paramAccessToken, String.Empty)
            FAccessTokenID = If(paramAccessTokenID, String.Empty)
            FTimeoutSeconds = paramTimeoutSeconds
            FHttp = New HttpClient()
            If paramTimeoutSeconds > 0 Then FHttp.Timeout = TimeSpan.FromSeconds(paramTimeoutSeconds)
            FHttp.DefaultRequestHeaders.Accept.ParseAdd("application/json")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            FHttp.Dispose()
        End Sub

#Region "Links"

        ''' <summary>
        ''' The entry hash the platform shows for an entry: its id in URL-safe Base64 without
        ''' padding. It is stored as SSPEntryHash and used in the file links.
        ''' </summary>
        Public Shared Function ComputeEntryHash(paramEntryID As Integer) As String
            Dim strBase64 As String = Convert.ToBase64String(Encoding.UTF8.GetBytes(paramEntryID.ToString(CultureInfo.InvariantCulture)))
            Return strBase64.TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Function

        ''' <summary>Link to the entry for signed-in platform users.</summary>
        Public Function BuildPrivateFileUrl(paramEntryID As Integer) As String
            Return FBaseUrl & "/file-entries/" & ComputeEntryHash(paramEntryID)
        End Function

        ''' <summary>
        ''' Direct link to the file through its share link; empty when either hash is missing.
        ''' </summary>
        Public Function BuildDirectFileUrl(paramLinkHash As String, paramEntryHash As String, paramExtension As String) As String
            If String.IsNullOrEmpty(paramLinkHash) OrElse String.IsNullOrEmpty(paramEntryHash) Then Return String.Empty
            Dim strExtension As String = If(paramExtension, String.Empty).TrimStart("."c)
            Return FBaseUrl & "/shareable-links/" & Uri.EscapeDataString(paramLinkHash) & "/" & Uri.EscapeDataString(paramEntryHash) &
                If(strExtension.Length = 0, String.Empty, "." & strExtension)
        End Function

#End Region

#Region "Calls"

        ''' <summary>The entry, or Nothing when the answer holds none. A missing entry answers 404.</summary>
        Public Async Function GetFileEntryAsync(paramEntryID As Integer) As Task(Of SspFileEntry)
            Dim myReply As JToken = Await SendAsync(HttpMethod.Get, "file-entries/" & paramEntryID.ToString(CultureInfo.InvariantCulture), Nothing).ConfigureAwait(False)
            Return ToFileEntry(myReply)
        End Function

        ''' <summary>Creates a folder (under paramParentID, else at the top) and returns its entry id.</summary>
        Public Async Function CreateFolderAsync(paramName As String, paramParentID As Integer?) As Task(Of Integer)
            Dim myBody As New JObject(New JProperty("name", paramName), New JProperty("parentID", paramParentID))
            Dim myReply As JToken = Await SendAsync(HttpMethod.Post, "folders", JsonBody(myBody)).ConfigureAwait(False)
            Return RequireEntry(ToFileEntry(myReply), "folder").EntryID
        End Function

        Public Async Function UploadFileAsync(paramFileBytes As Byte(), paramFileName As String, paramMimeType As String, paramParentID As Integer?,
                paramDuplicateAction As String, paramUploadType As String) As Task(Of SspFileEntry)
            Dim strMimeType As String = If(String.IsNullOrEmpty(paramMimeType), "application/octet-stream", paramMimeType)
            Dim myContent As Func(Of HttpContent) =
                Function()
                    Dim myForm As New MultipartFormDataContent()
                    Dim myFile As New ByteArrayContent(paramFileBytes)
                    myFile.Headers.ContentType = MediaTypeHeaderValue.Parse(strMimeType)
                    myForm.Add(myFile, "file", paramFileName)
                    If paramParentID.HasValue Then myForm.Add(New StringContent(paramParentID.Value.ToString(CultureInfo.InvariantCulture)), "parentID")
                    myForm.Add(New StringContent(If(paramDuplicateAction, String.Empty)), "duplicateAction")
                    myForm.Add(New StringContent(If(paramUploadType, String.Empty)), "uploadType")
                    Return myForm
                End Function
            Dim myReply As JToken = Await SendAsync(HttpMethod.Post, "uploads", myContent).ConfigureAwait(False)
            Return RequireEntry(ToFileEntry(myReply), "uploaded file")
        End Function

        ''' <summary>Deletes the entries: to the trash, or for good with paramDeleteForever.</summary>
        Public Async Function DeleteEntriesAsync(paramEntryIDs As Integer(), paramDeleteForever As Boolean) As Task
            Dim myBody As New JObject(New JProperty("entryIDs", New JArray(paramEntryIDs)), New JProperty("deleteForever", paramDeleteForever))
            Await SendAsync(HttpMethod.Post, "file-entries/delete", JsonBody(myBody)).ConfigureAwait(False)
        End Function

        ''' <summary>
        ''' The deletion state of each entry the platform reports on. DeletedAtKnown is set when
        ''' the state carries deletedAt at all; a blank one means the entry is not in the trash.
        ''' </summary>
        Public Async Function GetSyncInfoAsync(paramEntryIDs As List(Of Integer)) As Task(Of List(Of SspSyncEntryState))
            Dim myBody As New JObject(New JProperty("entryIDs", New JArray(paramEntryIDs)))
            Dim myReply As JToken = Await SendAsync(HttpMethod.Post, "file-entries/sync-info", JsonBody(myBody)).ConfigureAwait(False)
            Dim myStates As New List(Of SspSyncEntryState)()
            For Each myItem As JObject In ItemsOf(myReply)
                Dim myState As SspSyncEntryState = myItem.ToObject(Of SspSyncEntryState)()
                Dim myDeletedAt As JToken = myItem.GetValue("deletedAt", StringComparison.OrdinalIgnoreCase)
                myState.DeletedAtKnown = myDeletedAt IsNot Nothing
                myState.DeletedAt = If(myDeletedAt Is Nothing OrElse myDeletedAt.Type = JTokenType.Null, String.Empty, myDeletedAt.ToString())
                myStates.Add(myState)
            Next
            Return myStates
        End Function

        ''' <summary>Entries with one of the given names in the folder (or at the top without one).</summary>
        Public Async Function CheckDuplicatesAsync(paramFileNames As String(), paramParentID As Integer?) As Task(Of List(Of SspDuplicateInfo))
            Dim myBody As New JObject(New JProperty("fileNames", New JArray(paramFileNames)), New JProperty("parentID", paramParentID))
            Dim myReply As JToken = Await SendAsync(HttpMethod.Post, "file-entries/duplicates", JsonBody(myBody)).ConfigureAwait(False)
            Dim myDuplicates As New List(Of SspDuplicateInfo)()
            For Each myItem As JObject In ItemsOf(myReply)
                myDuplicates.Add(myItem.ToObject(Of SspDuplicateInfo)())
            Next
            Return myDuplicates
        End Function

        Public Async Function CreateShareLinkAsync(paramEntryID As Integer, paramAllowDownload As Boolean, paramAllowDirect As Boolean) As Task(Of SspShareLink)
            Return Await SendShareLinkAsync(HttpMethod.Post, paramEntryID, paramAllowDownload, paramAllowDirect).ConfigureAwait(False)
        End Function

        Public Async Function UpdateShareLinkAsync(paramEntryID As Integer, paramAllowDownload As Boolean, paramAllowDirect As Boolean) As Task(Of SspShareLink)
            Return Await SendShareLinkAsync(HttpMethod.Put, paramEntryID, paramAllowDownload, paramAllowDirect).ConfigureAwait(False)
        End Function

        Private Async Function SendShareLinkAsync(paramMethod As HttpMethod, paramEntryID As Integer, paramAllowDownload As Boolean, paramAllowDirect As Boolean) As Task(Of SspShareLink)
            Dim myBody As New JObject(New JProperty("allowDownload", paramAllowDownload), New JProperty("allowDirect", paramAllowDirect))
            Dim myReply As JToken = Await SendAsync(paramMethod, "file-entries/" & paramEntryID.ToString(CultureInfo.InvariantCulture) & "/shareable-link", JsonBody(myBody)).ConfigureAwait(False)
            If myReply Is Nothing OrElse myReply.Type <> JTokenType.Object Then
                Throw New InvalidOperationException("The SSP answer held no share link.")
            End If
            Return myReply.ToObject(Of SspShareLink)()
        End Function

#End Region

#Region "Transport"

        ''' <summary>
        ''' Sends one call with the bearer token and returns the parsed answer (Nothing for an empty
        ''' one). Logs in first when there is no token, and once more when the call answers 401.
        ''' paramContent makes the body afresh for each try, as a sent body is disposed.
        ''' </summary>
        Private Async Function SendAsync(paramMethod As HttpMethod, paramPath As String, paramContent As Func(Of HttpContent)) As Task(Of JToken)
            Dim blnLoggedIn As Boolean = False
            If FAccessToken.Length = 0 Then
                Await LoginAsync().ConfigureAwait(False)
                blnLoggedIn = True
            End If
            Dim myResponse As HttpResponseMessage = Await SendOnceAsync(paramMethod, paramPath, paramContent, True).ConfigureAwait(False)
            If myResponse.StatusCode = Net.HttpStatusCode.Unauthorized AndAlso Not blnLoggedIn AndAlso FEmail.Length > 0 Then
                myResponse.Dispose()
                Await LoginAsync().ConfigureAwait(False)
                myResponse = Await SendOnceAsync(paramMethod, paramPath, paramContent, True).ConfigureAwait(False)
            End If
            Using myResponse
                Return Await ReadReplyAsync(myResponse).ConfigureAwait(False)
            End Using
        End Function

        Private Async Function LoginAsync() As Task
            Dim myBody As New JObject(New JProperty("email", FEmail), New JProperty("password", FPassword))
            Dim myLogin As SspLoginInfo = Nothing
            Using myResponse As HttpResponseMessage = Await SendOnceAsync(HttpMethod.Post, "auth/login", JsonBody(myBody), False).ConfigureAwait(False)
                Dim myReply As JToken = Await ReadReplyAsync(myResponse).ConfigureAwait(False)
                If myReply IsNot Nothing AndAlso myReply.Type = JTokenType.Object Then myLogin = myReply.ToObject(Of SspLoginInfo)()
                If myLogin Is Nothing OrElse String.IsNullOrEmpty(myLogin.AccessToken) Then
                    Throw New SmartSSPApiException(CInt(myResponse.StatusCode), "The login answer held no access token.")
                End If
            End Using
            FAccessToken = myLogin.AccessToken
            FAccessTokenID = If(myLogin.AccessTokenID, String.Empty)
            FTokenChanged = True
        End Function

        Private Async Function SendOnceAsync(paramMethod As HttpMethod, paramPath As String, paramContent As Func(Of HttpContent), paramWithToken As Boolean) As Task(Of HttpResponseMessage)
            Using myRequest As New HttpRequestMessage(paramMethod, FApiUrl & "/" & paramPath)
                If paramContent IsNot Nothing Then myRequest.Content = paramContent()
                If paramWithToken Then myRequest.Headers.Authorization = New AuthenticationHeaderValue("Bearer", FAccessToken)
                Try
                    Return Await FHttp.SendAsync(myRequest).ConfigureAwait(False)
                Catch ex As TaskCanceledException
                    'HttpClient cancels a call that runs past its Timeout
                    Throw New SmartSSPTimeoutException(FTimeoutSeconds)
                End Try
            End Using
        End Function

        ''' <summary>
        ''' Parses the answer; a non-success status throws SmartSSPApiException with the answer's
        ''' "message" (else the status text).
        ''' </summary>
        Private Shared Async Function ReadReplyAsync(paramResponse As HttpResponseMessage) As Task(Of JToken)
            Dim strBody As String = Await paramResponse.Content.ReadAsStringAsync().ConfigureAwait(False)
            Dim myReply As JToken = Nothing
            Try
                myReply = ParseJson(strBody)
            Catch ex As JsonException
                If paramResponse.IsSuccessStatusCode Then Throw New InvalidOperationException("The SSP answer is not JSON: " & ex.Message)
            End Try
            If Not paramResponse.IsSuccessStatusCode Then
                Dim strMessage As String = String.Empty
                If myReply IsNot Nothing AndAlso myReply.Type = JTokenType.Object Then
                    Dim myMessage As JToken = CType(myReply, JObject).GetValue("message", StringComparison.OrdinalIgnoreCase)
                    If myMessage IsNot Nothing AndAlso myMessage.Type <> JTokenType.Null Then strMessage = myMessage.ToString()
                End If
                If strMessage.Length = 0 Then strMessage = If(paramResponse.ReasonPhrase, strBody)
                Throw New SmartSSPApiException(CInt(paramResponse.StatusCode), strMessage)
            End If
            If myReply IsNot Nothing AndAlso myReply.Type = JTokenType.Null Then Return Nothing
            Return myReply
        End Function

        ''' <summary>Dates stay as the platform wrote them (DeletedAt is text).</summary>
        Private Shared Function ParseJson(paramBody As String) As JToken
            If String.IsNullOrWhiteSpace(paramBody) Then Return Nothing
            Using myReader As New JsonTextReader(New IO.StringReader(paramBody))
                myReader.DateParseHandling = DateParseHandling.None
                Return JToken.ReadFrom(myReader)
            End Using
        End Function

        Private Shared Function JsonBody(paramBody As JObject) As Func(Of HttpContent)
            Dim strJson As String = paramBody.ToString(Formatting.None)
            Return Function() New StringContent(strJson, Encoding.UTF8, "application/json")
        End Function

        ''' <summary>The objects of an array answer.</summary>
        Private Shared Function ItemsOf(paramReply As JToken) As IEnumerable(Of JObject)
            If paramReply Is Nothing OrElse paramReply.Type <> JTokenType.Array Then Return New List(Of JObject)()
            Return paramReply.Children(Of JObject)()
        End Function

        ''' <summary>An entry object of the answer; a blank DeletedAt comes back empty, not Nothing.</summary>
        Private Shared Function ToFileEntry(paramReply As JToken) As SspFileEntry
            If paramReply Is Nothing OrElse paramReply.Type <> JTokenType.Object Then Return Nothing
            Dim myEntry As SspFileEntry = paramReply.ToObject(Of SspFileEntry)()
            If myEntry.DeletedAt Is Nothing Then myEntry.DeletedAt = String.Empty
            Return myEntry
        End Function

        Private Shared Function RequireEntry(paramEntry As SspFileEntry, paramWhat As String) As SspFileEntry
            If paramEntry Is Nothing Then Throw New InvalidOperationException("The SSP answer held no " & paramWhat & ".")
            Return paramEntry
        End Function

#End Region

    End Class

End Namespace

' Uploads file bytes for a source record into the Smart Storage Platform (SSP) and keeps the
' AcSSPFile manager table in step with what the SSP holds. A helper is built by CreateForCompany
' or CreateForStore, which read an AcSSPStore row and map it to a SmartSSPStoreInfo. The
' constructor then wraps that row's credentials and token in a SmartSSPHelper client that the
' helper owns and releases on Dispose. UploadForSourceAsync, MarkDeletedForSourceAsync and
' SyncFilesAsync each write a row state such as Pending, Live, Failed, Unknown or Deleted, call
' the client, and record the outcome. Because a client call can rotate the access token, each of
' them ends by calling PersistTokenIfChanged, which writes the new token back so FStore and the
' database stay current.
Imports System.IO
Imports SmartAccLibrary
Imports SmartAccLibrary.SmartAcc.Security

Namespace SmartStoragePlatform
    ''' <summary>
    ''' Ties the Smart Storage Platform store configuration together with the
    ''' API client. One instance per call to an SSP business method; dispose
    ''' when done. The tag code decides the folder within the store.
    ''' </summary>
    Public Class SmartSSPUploadHelper
        Implements IDisposable

        ''' <summary>
        ''' Store settings this helper was built from; PersistTokenIfChanged refreshes its token
        ''' fields after the client rotates them.
        ''' </summary>
        Private ReadOnly FStore As SmartSSPStoreInfo
        ''' <summary>
        ''' API client created in the constructor from FStore and owned by this instance; Dispose
        ''' releases it.
        ''' </summary>
        Private ReadOnly FClient As SmartSSPHelper

        Public ReadOnly Property Store As SmartSSPStoreInfo
            Get
                Return FStore
            End Get
        End Property

        Public ReadOnly Property Client As SmartSSPHelper
            Get
                Return FClient
            End Get
        End Property

        Public Sub New(paramStore As SmartSSPStoreInfo)
            If paramStore Is Nothing Then Throw New ArgumentNullException("paramStore")
            FStore = paramStore
            ' The client gets the already decrypted password and token from MapStoreRow, plus the
            ' store's timeout, so the store row must be mapped before any client call is made.
            FClient = New SmartSSPHelper(paramStore.SSPBaseUrl, paramStore.SSPApiPath, paramStore.SSPEmail,
                paramStore.SSPPassword, paramStore.AccessToken, paramStore.AccessTokenID, paramStore.TimeoutSeconds)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Only the client is released here; writing a rotated token back is left to
            ' PersistTokenIfChanged, which the business methods call themselves.
            FClient.Dispose()
        End Sub

        ''' <summary>
        ''' Create a helper bound to the active store of the given company.
        ''' Throws when none is configured.
        ''' </summary>
        Public Shared Function CreateForCompany(paramAcCompanyID As String) As SmartSSPUploadHelper
            ' LoadActiveStore returns Nothing rather than throwing when no active row exists, so
            ' the message for a missing store is raised here.
            Dim storeInfo As SmartSSPStoreInfo = LoadActiveStore(paramAcCompanyID)
            If storeInfo Is Nothing Then
                Throw New InvalidOperationException(String.Format("No active Smart Storage Platform store is configured for company {0}. Set one up in Smart Storage Platform Store and tick Active.", paramAcCompanyID))
            End If
            Return New SmartSSPUploadHelper(storeInfo)
        End Function

        Public Shared Function LoadActiveStore(paramAcCompanyID As String) As SmartSSPStoreInfo
            ' TOP 1 has no ORDER BY, so if a company has several rows with IsActive = 'Y', the
            ' query does not decide which of them is used.
            Dim cmd As New SymeTra("SELECT TOP 1 " &
                        "AcSSPStoreID, AcSSPStoreDesc, AcCompanyID, SSPBaseUrl, SSPApiPath, SSPEmail, SSPPassword, " &
                        "AccessToken, AccessTokenID, SSPBackendID, StorageType, SSPUploadType, SSPRootFolderID, TimeoutSeconds, " &
                        "DuplicateFileAction, SSPOrganizationName " &
                        "FROM AcSSPStore WHERE AcCompanyID = @AcCompanyID#s AND IsActive = N'Y'")
            cmd.SetParameter("AcCompanyID", paramAcCompanyID)
            Dim dt As DataTable = cmd.ExecuteDataTable()
            ' A company with no active store yields Nothing, which lets callers test for a store
            ' without catching an exception.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
            Return MapStoreRow(dt.Rows(0))
        End Function

        Public Shared Function CreateForStore(paramAcSSPStoreID As String) As SmartSSPUploadHelper
            ' The lookup is by store id alone and ignores IsActive, so an inactive store can still
            ' be opened explicitly.
            Dim cmd As New SymeTra("SELECT TOP 1 " &
                        "AcSSPStoreID, AcSSPStoreDesc, AcCompanyID, SSPBaseUrl, SSPApiPath, SSPEmail, SSPPassword, " &
                        "AccessToken, AccessTokenID, SSPBackendID, StorageType, SSPUploadType, SSPRootFolderID, TimeoutSeconds, " &
                        "DuplicateFileAction, SSPOrganizationName " &
                        "FROM AcSSPStore WHERE AcSSPStoreID = @AcSSPStoreID#s")
            cmd.SetParameter("AcSSPStoreID", paramAcSSPStoreID)
            Dim dt As DataTable = cmd.ExecuteDataTable()
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                Throw New InvalidOperationException(String.Format("Smart Storage Platform store {0} was not found.", paramAcSSPStoreID))
            End If
            Return New SmartSSPUploadHelper(MapStoreRow(dt.Rows(0)))
        End Function

        ''' <summary>
        ''' Copies one AcSSPStore row into a SmartSSPStoreInfo. FieldText turns NULL into an empty
        ''' string for the columns read through it, and DBNull.ToString also yields an empty string
        ''' for the plain ToString calls.
        ''' </summary>
        Private Shared Function MapStoreRow(paramRow As DataRow) As SmartSSPStoreInfo
            Dim storeInfo As New SmartSSPStoreInfo()
            storeInfo.AcSSPStoreID = paramRow("AcSSPStoreID").ToString()
            storeInfo.AcSSPStoreDesc = paramRow("AcSSPStoreDesc").ToString()
            storeInfo.AcCompanyID = paramRow("AcCompanyID").ToString()
            storeInfo.SSPBaseUrl = paramRow("SSPBaseUrl").ToString()
            storeInfo.SSPApiPath = paramRow("SSPApiPath").ToString()
            storeInfo.SSPEmail = paramRow("SSPEmail").ToString()
            ' Password and token are stored encrypted and are decrypted here, so the client only
            ' ever sees plain text; a value that fails to decrypt becomes empty instead of
            ' stopping the load.
            storeInfo.SSPPassword = DecryptData(FieldText(paramRow, "SSPPassword"))
            storeInfo.AccessToken = DecryptData(FieldText(paramRow, "AccessToken"))
            storeInfo.AccessTokenID = FieldText(paramRow, "AccessTokenID")
            storeInfo.SSPBackendID = FieldText(paramRow, "SSPBackendID")
            storeInfo.StorageType = FieldText(paramRow, "StorageType")
            storeInfo.SSPUploadType = paramRow("SSPUploadType").ToString()
            ' SSPRootFolderID is left unset when the column is NULL; later code reads HasValue to
            ' choose between the root folder and no folder.
            If Not IsDBNull(paramRow("SSPRootFolderID")) Then
                storeInfo.SSPRootFolderID = Convert.ToInt32(paramRow("SSPRootFolderID"))
            End If
            ' Convert.ToInt32 throws on DBNull, so TimeoutSeconds must be filled in on every store
            ' row this helper loads.
            storeInfo.TimeoutSeconds = Convert.ToInt32(paramRow("TimeoutSeconds"))
            storeInfo.DuplicateFileAction = paramRow("DuplicateFileAction").ToString()
            storeInfo.SSPOrganizationName = FieldText(paramRow, "SSPOrganizationName")
            Return storeInfo
        End Function

        ''' <summary>
        ''' Run a single pfAcSSPFileSyncUpdate call. A recovered SSP entry also
        ''' stamps the SSP identity (id, hash and private url) onto the
        ''' manager's row; other rows pass Nothing to leave the identity
        ''' untouched.
        ''' </summary>
        Private Sub UpdateFileRow(paramAcSSPFileID As String, paramStatus As String, paramMessage As String, paramSyncBy As String, paramRecoveredEntryID As Integer?, paramRecoveredHash As String)
            ' Builds one of two calls to pfAcSSPFileSyncUpdate. With a recovered entry id it also
            ' passes the SSP id, the hash and a private url built from that id; without one it
            ' passes only the four status fields.
            Dim cmd As SymeTra
            If paramRecoveredEntryID.HasValue Then
                cmd = New SymeTra("Exec pfAcSSPFileSyncUpdate @AcSSPFileID#s, @UploadStatus#s, @LastErrorMessage#s, @EditBy#s, @SSPEntryID#n, @SSPEntryHash#s, @FileUrl#s")
                cmd.SetParameter("SSPEntryID", paramRecoveredEntryID.Value)
                ' A missing hash is sent as an empty string rather than Nothing.
                cmd.SetParameter("SSPEntryHash", If(paramRecoveredHash, String.Empty))
                'point the url at the recovered entry's private link
                cmd.SetParameter("FileUrl", FClient.BuildPrivateFileUrl(paramRecoveredEntryID.Value))
            Else
                cmd = New SymeTra("Exec pfAcSSPFileSyncUpdate @AcSSPFileID#s, @UploadStatus#s, @LastErrorMessage#s, @EditBy#s")
            End If
            ' These four parameters are shared by both forms of the call, so they are set after
            ' the branch that chose the text.
            cmd.SetParameter("UploadStatus", paramStatus)
            cmd.SetParameter("LastErrorMessage", paramMessage)
            cmd.SetParameter("EditBy", paramSyncBy)
            cmd.SetParameter("AcSSPFileID", paramAcSSPFileID)
            cmd.ExecuteNonQueryCommand()
        End Sub

        ''' <summary>
        ''' Purge a manager row by id: gone from SSP for good, nothing left to
        ''' verify.
        ''' </summary>
        Private Sub PurgeFileRow(paramAcSSPFileID As String, paramSyncBy As String)
            ' Uses the same procedure as UpdateFileRow but with status Purge and a specific row
            ' id, unlike the store-wide purge at the start of SyncFilesAsync, which passes an
            ' empty id.
            Dim cmd As New SymeTra("Exec pfAcSSPFileSyncUpdate @AcSSPFileID#s, @UploadStatus#s, @LastErrorMessage#s, @EditBy#s")
            cmd.SetParameter("AcSSPFileID", paramAcSSPFileID)
            cmd.SetParameter("UploadStatus", "Purge")
            cmd.SetParameter("LastErrorMessage", String.Empty)
            cmd.SetParameter("EditBy", paramSyncBy)
            cmd.ExecuteNonQueryCommand()
        End Sub

        ''' <summary>
        ''' Persist a rotated token back to the store record, so the next run
        ''' starts with the current token.
        ''' </summary>
        Public Sub PersistTokenIfChanged()
            ' Does nothing unless the client reports a rotated token. The flag is cleared at the
            ' end, so repeated calls write at most once per rotation.
            If FClient.TokenChanged Then
                Dim cmd As New SymeTra("UPDATE AcSSPStore SET " &
                    "AccessToken = @AccessToken#s, " &
                    "AccessTokenID = @AccessTokenID#s, " &
                    "LastConnectedDate = GETDATE(), " &
                    "EditBy = @EditBy#s, " &
                    "EditDate = GETDATE(), " &
                    "Stamp = Stamp + 1 " &
                    "WHERE AcSSPStoreID = @AcSSPStoreID#s")
                ' The token is encrypted with the same key and IV that DecryptData uses, so
                ' MapStoreRow can read it back on the next load.
                cmd.SetParameter("AccessToken", EncryptData(FClient.AccessToken))
                cmd.SetParameter("AccessTokenID", FClient.AccessTokenID)
                cmd.SetParameter("EditBy", CurrentUserID())
                cmd.SetParameter("AcSSPStoreID", FStore.AcSSPStoreID)
                cmd.ExecuteNonQueryCommand()
                ' The in-memory store record is updated too, keeping FStore in step with the row
                ' just written.
                FStore.AccessToken = FClient.AccessToken
                FStore.AccessTokenID = FClient.AccessTokenID
                FClient.TokenChanged = False
            End If
        End Sub

        Public Shared Function EncryptData(sData As String) As String
            ' Empty or Nothing input is returned as an empty string without touching the cipher,
            ' which matches DecryptData's handling of empty values.
            If String.IsNullOrEmpty(sData) Then Return String.Empty
            Dim objSecurity As New SmartAccSecurity(SmartAccSecureKey.SmartTripleDesKey(), SmartAccSecureKey.SmartTripleDesIV())
            Return objSecurity.Encrypt(sData)
        End Function

        Public Shared Function DecryptData(sEncryptData As String) As String
            If String.IsNullOrEmpty(sEncryptData) Then Return String.Empty
            ' The try covers building the cipher as well as decrypting, so any failure in either
            ' step yields an empty string.
            Try
                Dim objSecurity As New SmartAccSecurity(SmartAccSecureKey.SmartTripleDesKey(), SmartAccSecureKey.SmartTripleDesIV())
                Return objSecurity.Decrypt(sEncryptData)
            Catch ex As Exception
                'a value that cannot be decrypted comes back empty
                Return String.Empty
            End Try
        End Function

        Public Shared Function GetMimeTypeFromExtension(paramFileName As String) As String
            ' The extension is lowercased, so matching ignores case; for example "Scan.PDF" gives
            ' ".pdf" and maps to application/pdf. A Nothing name gives an empty extension, and
            ' "data.tar.gz" gives ".gz"; both fall through to application/octet-stream.
            Select Case Path.GetExtension(If(paramFileName, String.Empty)).ToLowerInvariant()
                Case ".jpg", ".jpeg" : Return "image/jpeg"
                Case ".png" : Return "image/png"
                Case ".gif" : Return "image/gif"
                Case ".webp" : Return "image/webp"
                Case ".bmp" : Return "image/bmp"
                Case ".pdf" : Return "application/pdf"
                Case ".zip" : Return "application/zip"
                Case ".txt" : Return "text/plain"
                Case Else : Return "application/octet-stream"
            End Select
        End Function

        ''' <summary>Bookkeeping update of the status on AcSSPFile.</summary>
        Private Sub MarkRowOutcome(paramAcSSPFileID As String, paramStatus As String, paramErrorMessage As String)
            ' Nothing is treated as an empty message, which NULLIF in the SQL stores as NULL and
            ' so clears LastErrorMessage.
            Dim errText As String = If(paramErrorMessage, String.Empty)
            ' The message is cut to its first 500 characters, so a 750-character exception text
            ' keeps only characters 0 to 499.
            If errText.Length > 500 Then errText = errText.Substring(0, 500)
            Dim cmd As New SymeTra("UPDATE AcSSPFile SET " &
                    "UploadStatus = @UploadStatus#s, " &
                    "LastErrorMessage = NULLIF(@LastErrorMessage#s, N''), " &
                    "EditBy = @UserID#s, " &
                    "EditDate = GETDATE(), " &
                    "Stamp = Stamp + 1 " &
                    "WHERE AcSSPFileID = @AcSSPFileID#s")
            cmd.SetParameter("UploadStatus", paramStatus)
            cmd.SetParameter("LastErrorMessage", errText)
            cmd.SetParameter("UserID", CurrentUserID())
            cmd.SetParameter("AcSSPFileID", paramAcSSPFileID)
            cmd.ExecuteNonQueryCommand()
        End Sub

        Private Shared Function CurrentUserID() As String
            ' The same fixed user id is written to the audit columns by every write that calls
            ' this; only the sync procedure calls take the caller's paramSyncBy instead.
            Return "PROCESS MANAGER"
        End Function

        Private Shared Function IsAbsoluteHttpUrl(paramUrl As String) As Boolean
            If String.IsNullOrEmpty(paramUrl) Then Return False
            ' Only the scheme prefix is checked, ignoring case; a relative path such as "/files/5"
            ' returns False.
            Return paramUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
                   paramUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function FieldText(row As DataRow, columnName As String) As String
            ' Maps NULL to an empty string, so callers can compare values without checking for
            ' DBNull.
            If IsDBNull(row(columnName)) Then Return String.Empty
            Return row(columnName).ToString()
        End Function

        ''' <summary>
        ''' Resolves an active tag code for this store to an SSP folder id. It reuses the cached
        ''' SSPFolderID when the SSP still has that folder, and otherwise creates a folder named
        ''' after the tag and caches the new id.
        ''' </summary>
        Public Async Function EnsureFolderTagAsync(paramTagCode As String) As Task(Of SspFolderTagInfo)
            Dim cmd As New SymeTra("SELECT TOP 1 " &
                        "AcSSPFolderTagID, FolderName, SSPFolderID " &
                        "FROM AcSSPFolderTag " &
                        "WHERE AcSSPStoreID = @AcSSPStoreID#s AND TagCode = @TagCode#s AND IsActive = N'Y'")
            cmd.SetParameter("AcSSPStoreID", FStore.AcSSPStoreID)
            cmd.SetParameter("TagCode", paramTagCode)
            Dim dt As DataTable = cmd.ExecuteDataTable()
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                ' An unknown or inactive tag stops the upload before any AcSSPFile row is written.
                Throw New InvalidOperationException(String.Format("SSP folder tag '{0}' is not set up (or not active) for store '{1}'. Add it in Smart Storage Platform Store.", paramTagCode, FStore.AcSSPStoreDesc))
            End If
            Dim row As DataRow = dt.Rows(0)
            Dim tag As New SspFolderTagInfo()
            tag.AcSSPFolderTagID = row("AcSSPFolderTagID").ToString()
            tag.FolderName = row("FolderName").ToString()
            Dim cachedFolderID As Integer? = Nothing
            If Not IsDBNull(row("SSPFolderID")) Then
                cachedFolderID = Convert.ToInt32(row("SSPFolderID"))
                'verify the cached folder still exists in the SSP: a missing
                'folder or one with DeletedAt set counts as gone and is
                'created fresh below
                Dim cachedFolderEntry As SspFileEntry = Nothing
                Try
                    ' A 404 means the folder is gone and falls through to the create step below;
                    ' any other API error, or any other exception type, propagates to the caller.
                    cachedFolderEntry = Await FClient.GetFileEntryAsync(cachedFolderID.Value).ConfigureAwait(False)
                Catch apiEx As SmartSSPApiException
                    If apiEx.StatusCode <> 404 Then Throw
                End Try
                ' A folder that still exists but has DeletedAt set is in the SSP trash, so it is
                ' treated the same as a missing one.
                If cachedFolderEntry IsNot Nothing AndAlso Not String.IsNullOrEmpty(cachedFolderEntry.DeletedAt) Then
                    cachedFolderEntry = Nothing
                End If
                If cachedFolderEntry IsNot Nothing Then
                    tag.SSPFolderID = cachedFolderID.Value
                    Return tag
                End If
            End If
            ' The new folder is created under the store root folder, or with Nothing when the
            ' store has none, and its id is saved so the next call finds it cached.
            Dim sspFolderID As Integer = Await FClient.CreateFolderAsync(tag.FolderName, FStore.SSPRootFolderID).ConfigureAwait(False)
            Dim saveCmd As New SymeTra("UPDATE AcSSPFolderTag SET " &
                        "SSPFolderID = @SSPFolderID#n, " &
                        "EditBy = @EditBy#s, " &
                        "EditDate = GETDATE(), " &
                        "Stamp = Stamp + 1 " &
                        "WHERE AcSSPFolderTagID = @AcSSPFolderTagID#s")
            saveCmd.SetParameter("SSPFolderID", sspFolderID)
            saveCmd.SetParameter("EditBy", CurrentUserID())
            saveCmd.SetParameter("AcSSPFolderTagID", tag.AcSSPFolderTagID)
            ' The database write runs only after the SSP create has returned an id.
            saveCmd.ExecuteNonQueryCommand()
            tag.SSPFolderID = sspFolderID
            Return tag
        End Function

        ''' <summary>
        ''' Writes or reuses a Pending AcSSPFile row first, then uploads. On success it creates the
        ''' share link and sets the row to Live; on failure it marks the row Unknown or Failed. The
        ''' token is persisted in every case. Errors are returned in the result rather than thrown,
        ''' except those raised before the upload's Try block.
        ''' </summary>
        Public Async Function UploadForSourceAsync(paramSourceTableName As String, paramSourceRecordID As String, paramTagCode As String,
                paramFileBytes As Byte(), paramFileName As String, paramMimeType As String,
                Optional paramCreateShareLink As Boolean = True) As Task(Of SmartSSPUploadResult)
            Dim result As New SmartSSPUploadResult()
            Dim folderTag As SspFolderTagInfo = Nothing
            ' An empty tag code means an untagged upload: no folder tag, and the store root folder
            ' is used below.
            If Not String.IsNullOrEmpty(paramTagCode) Then
                ' A failure here propagates before any row is written or the token is persisted,
                ' because it happens outside the Try block.
                folderTag = Await EnsureFolderTagAsync(paramTagCode).ConfigureAwait(False)
            End If
            ' In rename mode every upload gets a new row; for any other DuplicateFileAction value
            ' the latest row for the source record may be reused.
            Dim renameDuplicates As Boolean = "rename".Equals(FStore.DuplicateFileAction, StringComparison.OrdinalIgnoreCase)
            Dim existingRowID As String = Nothing
            If Not renameDuplicates Then
                ' Only the most recent row by LastUploadDate is compared. For example, if the
                ' latest is "invoice.pdf" with tag A, a new "INVOICE.PDF" with tag A reuses it,
                ' while the same name with tag B or no tag gets a new row.
                Dim lastCmd As New SymeTra("SELECT TOP 1 AcSSPFileID, FileName, AcSSPFolderTagID " &
                        "FROM AcSSPFile " &
                        "WHERE AcCompanyID = @AcCompanyID#s AND SourceTableName = @SourceTableName#s AND SourceRecordID = @SourceRecordID#s " &
                        "ORDER BY LastUploadDate DESC")
                lastCmd.SetParameter("AcCompanyID", FStore.AcCompanyID)
                lastCmd.SetParameter("SourceTableName", paramSourceTableName)
                lastCmd.SetParameter("SourceRecordID", paramSourceRecordID)
                Dim lastDt As DataTable = lastCmd.ExecuteDataTable()
                If lastDt IsNot Nothing AndAlso lastDt.Rows.Count > 0 Then
                    Dim sameName As String = FieldText(lastDt.Rows(0), "FileName")
                    Dim sameTag As String = FieldText(lastDt.Rows(0), "AcSSPFolderTagID")
                    ' An untagged upload compares as an empty string, which matches FieldText's
                    ' empty result for a NULL tag column.
                    Dim newTag As String = If(folderTag IsNot Nothing, folderTag.AcSSPFolderTagID, String.Empty)
                    If sameName.Equals(paramFileName, StringComparison.OrdinalIgnoreCase) AndAlso sameTag.Equals(newTag, StringComparison.OrdinalIgnoreCase) Then
                        existingRowID = lastDt.Rows(0)("AcSSPFileID").ToString()
                    End If
                End If
            End If
            If existingRowID Is Nothing Then
                ' The row is inserted as Pending before the upload starts, so a crash or lost
                ' answer still leaves a row that SyncFilesAsync can resolve by file name.
                existingRowID = Guid.NewGuid().ToString()
                Dim insertCmd As New SymeTra("INSERT INTO AcSSPFile " &
                        "(AcSSPFileID, AcCompanyID, AcSSPStoreID, AcSSPFolderTagID, SourceTableName, SourceRecordID, FileName, " &
                        "MimeType, UploadStatus, LastUploadDate, " &
                        "CreateBy, CreateDate, EditBy, EditDate, Stamp) " &
                        "VALUES " &
                        "(@AcSSPFileID#s, @AcCompanyID#s, @AcSSPStoreID#s, NULLIF(@AcSSPFolderTagID#s, N''), @SourceTableName#s, " &
                        "@SourceRecordID#s, @FileName#s, " &
                        "@MimeType#s, N'Pending', GETDATE(), " &
                        "@UserID#s, GETDATE(), @UserID#s, GETDATE(), 0)")
                insertCmd.SetParameter("AcSSPFileID", existingRowID)
                insertCmd.SetParameter("AcCompanyID", FStore.AcCompanyID)
                insertCmd.SetParameter("AcSSPStoreID", FStore.AcSSPStoreID)
                insertCmd.SetParameter("AcSSPFolderTagID", If(folderTag IsNot Nothing, folderTag.AcSSPFolderTagID, String.Empty))
                insertCmd.SetParameter("SourceTableName", paramSourceTableName)
                insertCmd.SetParameter("SourceRecordID", paramSourceRecordID)
                insertCmd.SetParameter("FileName", paramFileName)
                insertCmd.SetParameter("MimeType", paramMimeType)
                insertCmd.SetParameter("UserID", CurrentUserID())
                insertCmd.ExecuteNonQueryCommand()
            Else
                ' A reused row goes back to Pending and takes the new tag, name and MIME type. Its
                ' previous SSP id and url are not touched here and are replaced only by the Live
                ' update.
                Dim reuseCmd As New SymeTra("UPDATE AcSSPFile SET " &
                        "UploadStatus = N'Pending', " &
                        "AcSSPFolderTagID = NULLIF(@AcSSPFolderTagID#s, N''), " &
                        "FileName = @FileName#s, " &
                        "MimeType = @MimeType#s, " &
                        "LastUploadDate = GETDATE(), " &
                        "EditBy = @UserID#s, " &
                        "EditDate = GETDATE(), " &
                        "Stamp = Stamp + 1 " &
                        "WHERE AcSSPFileID = @AcSSPFileID#s")
                reuseCmd.SetParameter("AcSSPFolderTagID", If(folderTag IsNot Nothing, folderTag.AcSSPFolderTagID, String.Empty))
                reuseCmd.SetParameter("FileName", paramFileName)
                reuseCmd.SetParameter("MimeType", paramMimeType)
                reuseCmd.SetParameter("UserID", CurrentUserID())
                reuseCmd.SetParameter("AcSSPFileID", existingRowID)
                reuseCmd.ExecuteNonQueryCommand()
            End If
            ' The row id is returned whatever happens next, so callers can follow up on a Failed
            ' or Unknown row.
            result.AcSSPFileID = existingRowID

            Try
                ' Target folder: the tag's folder when a tag was given, otherwise the store root
                ' folder, otherwise Nothing.
                Dim sspFolderID As Integer? = Nothing
                If folderTag IsNot Nothing Then
                    sspFolderID = folderTag.SSPFolderID
                Else
                    If FStore.SSPRootFolderID.HasValue Then sspFolderID = FStore.SSPRootFolderID
                End If
                ' The store's DuplicateFileAction is passed through, and an empty SSPUploadType
                ' defaults to "ssp".
                Dim entry As SspFileEntry = Await FClient.UploadFileAsync(paramFileBytes, paramFileName, paramMimeType, sspFolderID,
                    FStore.DuplicateFileAction, If(String.IsNullOrEmpty(FStore.SSPUploadType), "ssp", FStore.SSPUploadType)).ConfigureAwait(False)

                Dim shareLink As SspShareLink = Nothing
                Dim fileUrl As String
                If paramCreateShareLink Then
                    ' If the new link does not allow direct access, one update is tried; if that
                    ' update throws, the link already created is kept.
                    shareLink = Await FClient.CreateShareLinkAsync(entry.EntryID, True, True).ConfigureAwait(False)
                    If Not shareLink.AllowDirect Then
                        Try
                            shareLink = Await FClient.UpdateShareLinkAsync(entry.EntryID, True, True).ConfigureAwait(False)
                        Catch
                            'best effort: keep the link that was created
                        End Try
                    End If

                    'direct url first, then the entry's own absolute url, then
                    'the public share url
                    fileUrl = FClient.BuildDirectFileUrl(shareLink.LinkHash, entry.EntryHash, entry.Extension)
                    ' URL fallback chain. For example, an empty direct url with entry.Url
                    ' "/files/5", which is not absolute, falls through to the share link's
                    ' PublicUrl.
                    If fileUrl.Length = 0 AndAlso IsAbsoluteHttpUrl(entry.Url) Then fileUrl = entry.Url
                    If fileUrl.Length = 0 Then fileUrl = shareLink.PublicUrl
                Else
                    ' Without a share link the row points at the entry's private url, built from
                    ' its id alone.
                    fileUrl = FClient.BuildPrivateFileUrl(entry.EntryID)
                End If
                Dim liveCmd As New SymeTra("UPDATE AcSSPFile SET " &
                            "UploadStatus = N'Live', " &
                            "FileName = @FileName#s, " &
                            "SSPEntryID = @SSPEntryID#n, " &
                            "SSPEntryHash = @SSPEntryHash#s, " &
                            "FileUrl = @FileUrl#s, " &
                            "FileSize = @FileSize#n, " &
                            "LastErrorMessage = NULL, " &
                            "LastUploadDate = GETDATE(), " &
                            "EditBy = @UserID#s, " &
                            "EditDate = GETDATE(), " &
                            "Stamp = Stamp + 1 " &
                            "WHERE AcSSPFileID = @AcSSPFileID#s")
                ' The SSP's stored name is preferred because it can differ from the requested one,
                ' for example after a duplicate was renamed; the requested name is used only when
                ' the SSP returns none.
                liveCmd.SetParameter("FileName", If(String.IsNullOrEmpty(entry.Name), paramFileName, entry.Name))
                liveCmd.SetParameter("SSPEntryID", entry.EntryID)
                ' The hash is computed locally from the entry id rather than taken from
                ' entry.EntryHash.
                liveCmd.SetParameter("SSPEntryHash", SmartSSPHelper.ComputeEntryHash(entry.EntryID))
                liveCmd.SetParameter("FileUrl", fileUrl)
                liveCmd.SetParameter("FileSize", entry.FileSize)
                liveCmd.SetParameter("UserID", CurrentUserID())
                liveCmd.SetParameter("AcSSPFileID", existingRowID)
                liveCmd.ExecuteNonQueryCommand()

                result.Success = True
                result.UploadStatus = "Live"
                ' SspUrl is the entry's raw url, while FileUrl is the link chosen above and stored
                ' on the row.
                result.SspUrl = entry.Url
                result.SSPEntryID = entry.EntryID
                result.FileUrl = fileUrl
            Catch timeoutEx As SmartSSPTimeoutException
                MarkRowOutcome(existingRowID, "Unknown", timeoutEx.Message)
                result.Success = False
                result.UploadStatus = "Unknown"
                result.ErrorMessage = timeoutEx.Message
            Catch apiEx As SmartSSPApiException
                ' The SSP's own message is stored and returned instead of the exception text.
                MarkRowOutcome(existingRowID, "Failed", apiEx.SSPMessage)
                result.Success = False
                result.UploadStatus = "Failed"
                result.ErrorMessage = apiEx.SSPMessage
            Catch ex As Exception
                MarkRowOutcome(existingRowID, "Failed", ex.Message)
                result.Success = False
                result.UploadStatus = "Failed"
                result.ErrorMessage = ex.Message
            Finally
                ' Runs on every outcome, so a token rotated during a failed upload is still
                ' written back.
                PersistTokenIfChanged()
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Mark every not yet deleted row for a source record Deleted. When
        ''' asked, the entries are also deleted in the SSP right away, best
        ''' effort.
        ''' </summary>
        Public Async Function MarkDeletedForSourceAsync(paramSourceTableName As String, paramSourceRecordID As String,
                Optional paramDeleteInSSPNow As Boolean = False) As Task
            ' Selects rows by company and source record, not by store, so rows written through
            ' another store of the same company are included.
            Dim fileCmd As New SymeTra("SELECT AcSSPFileID, SSPEntryID " &
                        "FROM AcSSPFile " &
                        "WHERE AcCompanyID = @AcCompanyID#s AND SourceTableName = @SourceTableName#s AND SourceRecordID = @SourceRecordID#s " &
                        "AND UploadStatus <> N'Deleted'")
            fileCmd.SetParameter("AcCompanyID", FStore.AcCompanyID)
            fileCmd.SetParameter("SourceTableName", paramSourceTableName)
            fileCmd.SetParameter("SourceRecordID", paramSourceRecordID)
            Dim dt As DataTable = fileCmd.ExecuteDataTable()
            ' No matching rows means nothing is deleted and no SSP call is made.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return

            If paramDeleteInSSPNow Then
                Dim entryIDs As New List(Of Integer)()
                For Each row As DataRow In dt.Rows
                    ' Rows that never got an SSP id are skipped for the SSP delete but are still
                    ' marked Deleted below.
                    If Not IsDBNull(row("SSPEntryID")) Then entryIDs.Add(Convert.ToInt32(row("SSPEntryID")))
                Next
                If entryIDs.Count > 0 Then
                    Try
                        ' All entry ids go in one batched call. Any failure is ignored, and the
                        ' rows are still marked Deleted, which leaves SyncFilesAsync to see later
                        ' whether the entries are gone or in the trash.
                        Await FClient.DeleteEntriesAsync(entryIDs.ToArray(), False).ConfigureAwait(False)
                    Catch
                        'best effort
                    End Try
                    PersistTokenIfChanged()
                End If
            End If

            For Each row As DataRow In dt.Rows
                ' Passing Nothing clears LastErrorMessage through NULLIF.
                MarkRowOutcome(row("AcSSPFileID").ToString(), "Deleted", Nothing)
            Next
        End Function

        ''' <summary>
        ''' Verify every trackable file in the SSP and fold what comes back
        ''' into the manager table. Rows without an SSP id are resolved by
        ''' looking up their file name instead.
        ''' </summary>
        Public Async Function SyncFilesAsync(paramSyncBy As String) As Task(Of SmartSSPSyncResult)
            ' Runs a store-wide purge first, then loads this store's rows and sorts them by
            ' whether they have an SSP id. Rows with an id are checked against the SSP's sync
            ' state in chunks, and each row is moved between Live and Deleted or purged. Rows
            ' without an id are looked up by name and become Live with a recovered identity, or
            ' Failed. Counts and log lines build up in the result.
            Dim result As New SmartSSPSyncResult()
            Dim purgeCmd As New SymeTra("Exec pfAcSSPFileSyncUpdate @AcSSPFileID#s, @UploadStatus#s, @LastErrorMessage#s, @EditBy#s")
            purgeCmd.SetParameter("AcSSPFileID", String.Empty)
            purgeCmd.SetParameter("UploadStatus", "Purge")
            purgeCmd.SetParameter("LastErrorMessage", String.Empty)
            purgeCmd.SetParameter("EditBy", paramSyncBy)
            ' The purge call is read as a table, and its rCount is added to PurgedCount before any
            ' per-row purges are counted.
            Dim purgeResult As DataTable = purgeCmd.ExecuteDataTable()
            If purgeResult IsNot Nothing AndAlso purgeResult.Rows.Count > 0 Then
                result.PurgedCount += Convert.ToInt32(purgeResult.Rows(0)("rCount"))
            End If
            Dim getCmd As New SymeTra("Exec pfAcSSPFileSyncGet @AcSSPStoreID#s")
            getCmd.SetParameter("AcSSPStoreID", FStore.AcSSPStoreID)
            Dim dt As DataTable = getCmd.ExecuteDataTable()
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return result
            ' CheckedCount counts manager rows, not distinct SSP entries, since several rows can
            ' share one entry.
            result.CheckedCount = dt.Rows.Count

            'live rows grouped by their ssp entry id; other rows are resolved
            'in a later step by their file name
            Dim liveRowsByEntryID As New Dictionary(Of Integer, List(Of DataRow))()
            Dim otherRows As New List(Of DataRow)()
            For Each row As DataRow In dt.Rows
                If Not IsDBNull(row("SSPEntryID")) Then
                    Dim rowEntryID As Integer = Convert.ToInt32(row("SSPEntryID"))
                    ' Rows sharing an entry id are grouped, so one SSP lookup serves all of them.
                    If Not liveRowsByEntryID.ContainsKey(rowEntryID) Then
                        liveRowsByEntryID.Add(rowEntryID, New List(Of DataRow)())
                    End If
                    liveRowsByEntryID(rowEntryID).Add(row)
                Else
                    otherRows.Add(row)
                End If
            Next

            'fetch the sync state of the live entries, 200 at a time
            Dim sspStates As New Dictionary(Of Integer, SspSyncEntryState)()
            Dim liveEntryIDs As New List(Of Integer)(liveRowsByEntryID.Keys)
            ' Entry ids are sent 200 at a time; for example 450 ids are sent as chunks starting at
            ' 0, 200 and 400, with sizes 200, 200 and 50.
            For offset As Integer = 0 To liveEntryIDs.Count - 1 Step 200
                Dim chunk As List(Of Integer) = liveEntryIDs.GetRange(offset, Math.Min(200, liveEntryIDs.Count - offset))
                For Each state As SspSyncEntryState In Await FClient.GetSyncInfoAsync(chunk).ConfigureAwait(False)
                    ' If the same id comes back more than once, the last state wins.
                    sspStates(state.EntryID) = state
                Next
            Next
            'fold the state of each live entry into its rows
            Dim tnEntryID As Integer
            Dim tnGone As Boolean
            Dim tnTrashedAt As String
            Dim tnVerified As Boolean
            Dim sspEntry As SspFileEntry
            Dim intTransitionCount As Integer
            ' Per entry: no state returned means unverifiable; a known DeletedAt is used directly;
            ' otherwise the entry is fetched on its own, where Nothing or a 404 means gone for
            ' good and any other error means unverifiable.
            For Each tnEntryID In liveEntryIDs
                ' These variables are declared outside the loop, so they are reset for each entry.
                tnGone = False
                tnTrashedAt = String.Empty
                tnVerified = True
                Dim tnState As SspSyncEntryState = Nothing
                If Not sspStates.TryGetValue(tnEntryID, tnState) Then
                    'no state came back for this entry
                    tnVerified = False
                ElseIf tnState.DeletedAtKnown Then
                    tnTrashedAt = tnState.DeletedAt
                Else
                    Try
                        sspEntry = Await FClient.GetFileEntryAsync(tnEntryID).ConfigureAwait(False)
                        If sspEntry Is Nothing Then
                            tnGone = True
                        Else
                            tnTrashedAt = sspEntry.DeletedAt
                        End If
                    Catch apiEx As SmartSSPApiException
                        If apiEx.StatusCode = 404 Then
                            tnGone = True
                        Else
                            tnVerified = False
                        End If
                    Catch
                        tnVerified = False
                    End Try
                End If
                For Each row As DataRow In liveRowsByEntryID(tnEntryID)
                    ' The status comparison ignores case; it decides whether a row is already
                    ' Deleted.
                    Dim rowIsDeleted As Boolean = row("UploadStatus").ToString().Equals("Deleted", StringComparison.OrdinalIgnoreCase)
                    ' Unverifiable rows are only counted and left unchanged, so a later sync can
                    ' try them again.
                    If Not tnVerified Then
                        result.UnverifiableCount += 1
                    ElseIf tnGone Then
                        If rowIsDeleted Then
                            'a file gone for good holds no claim in the manager
                            result.RemovedFiles.Add(DescribeFileRow(row, "gone from SSP for good"))
                            ' A row already Deleted whose entry is now gone for good is purged, so
                            ' it drops out of later syncs.
                            PurgeFileRow(row("AcSSPFileID").ToString(), paramSyncBy)
                            result.PurgedCount += 1
                        Else
                            ' A row not yet Deleted whose entry is gone is marked Deleted, not
                            ' purged; it is purged on a later sync once it is seen as both Deleted
                            ' and gone.
                            UpdateFileRow(row("AcSSPFileID").ToString(), "Deleted", "Not found in SSP (permanently deleted) - marked Deleted by sync.", paramSyncBy, Nothing, Nothing)
                            result.ChangedFiles.Add(DescribeFileRow(row, "Live -> Deleted (not found in SSP)"))
                            result.MarkedDeletedCount += 1
                        End If
                    ElseIf Not String.IsNullOrEmpty(tnTrashedAt) Then
                        ' Still in the trash and already Deleted: counted only, no write.
                        If rowIsDeleted Then
                            result.StillDeletedCount += 1
                        Else
                            ' The trash date as returned by the SSP is written into the row
                            ' message and the log line.
                            UpdateFileRow(row("AcSSPFileID").ToString(), "Deleted", String.Format("In the SSP trash since {0} (auto-cleared after 30 days) - marked Deleted by sync.", tnTrashedAt), paramSyncBy, Nothing, Nothing)
                            result.ChangedFiles.Add(DescribeFileRow(row, String.Format("Live -> Deleted (in the SSP trash since {0})", tnTrashedAt)))
                            result.MarkedDeletedCount += 1
                        End If
                    Else
                        If rowIsDeleted Then
                            'alive again, somebody restored it from the trash
                            UpdateFileRow(row("AcSSPFileID").ToString(), "Live", "Restored from the SSP trash - marked Live by sync.", paramSyncBy, Nothing, Nothing)
                            result.ChangedFiles.Add(DescribeFileRow(row, "Deleted -> Live (restored from the SSP trash)"))
                            result.RestoredCount += 1
                        ElseIf row("UploadStatus").ToString().Equals("Unknown", StringComparison.OrdinalIgnoreCase) Then
                            'the upload timed out but it landed in the SSP
                            UpdateFileRow(row("AcSSPFileID").ToString(), "Live", "Confirmed in SSP by sync (upload had timed out).", paramSyncBy, Nothing, Nothing)
                            result.RecoveredCount += 1
                        Else
                            ' Any other status with a live entry, Live or otherwise, is counted as
                            ' alive without a write.
                            result.AliveCount += 1
                        End If
                    End If
                Next
                'persist a rotated token every 200 entries
                intTransitionCount += 1
                ' The counter counts entries processed; writing the token every 200 entries keeps
                ' a rotated token saved even if a later call in a long sync throws.
                If intTransitionCount >= 200 Then
                    intTransitionCount = 0
                    PersistTokenIfChanged()
                End If
            Next

            'resolve the rows without an SSP id by looking up their file name
            For Each strRow As DataRow In otherRows
                ' Rows without an SSP id are found by name only in the folder their upload
                ' targeted.
                Dim tnDuplicateFolder As Integer? = Nothing
                ' A tagged row whose tag has no cached SSP folder cannot be searched; it is
                ' counted as unverifiable and skipped.
                If Not IsDBNull(strRow("AcSSPFolderTagID")) Then
                    'look only in the folder the file was uploaded to
                    If Not IsDBNull(strRow("TagSSPFolderID")) Then
                        tnDuplicateFolder = Convert.ToInt32(strRow("TagSSPFolderID"))
                    Else
                        'the tag has no SSP folder: nothing to look in
                        result.UnverifiableCount += 1
                        Continue For
                    End If
                Else
                    'untagged upload: look in the store root folder, if any
                    If FStore.SSPRootFolderID.HasValue Then tnDuplicateFolder = FStore.SSPRootFolderID
                End If
                Dim tnFileName As String = strRow("FileName").ToString()
                Dim tnDuplicates As List(Of SspDuplicateInfo) = Nothing
                Dim tnMatch As SspDuplicateInfo = Nothing
                Try
                    ' One name per call; the first candidate whose name matches ignoring case is
                    ' taken as the file.
                    tnDuplicates = Await FClient.CheckDuplicatesAsync(New String() {tnFileName}, tnDuplicateFolder).ConfigureAwait(False)
                    For Each tnCandidate As SspDuplicateInfo In tnDuplicates
                        If tnCandidate.Name.Equals(tnFileName, StringComparison.OrdinalIgnoreCase) Then
                            tnMatch = tnCandidate
                            Exit For
                        End If
                    Next
                Catch
                    'lookup failed: treat as unverifiable for now
                    result.UnverifiableCount += 1
                    Continue For
                End Try
                If tnMatch IsNot Nothing Then
                    'the upload answer was lost but the file is in the SSP:
                    'recover its identity onto the manager row
                    UpdateFileRow(strRow("AcSSPFileID").ToString(), "Live", "Recovered by sync: found in SSP by name after the upload answer was lost.", paramSyncBy, tnMatch.EntryID, tnMatch.EntryHash)
                    result.RecoveredCount += 1
                Else
                    'not found by name: the upload never completed
                    UpdateFileRow(strRow("AcSSPFileID").ToString(), "Failed", "Upload never completed (timed out and not found in SSP) - marked Failed by sync.", paramSyncBy, Nothing, Nothing)
                    result.MarkedFailedCount += 1
                End If
            Next

            ' A final write catches any rotation since the last 200-entry checkpoint, including
            ' rotations during the name lookups.
            PersistTokenIfChanged()
            Return result
        End Function

        ''' <summary>
        ''' Compact one-line description of a manager row for the sync log.
        ''' </summary>
        Private Shared Function DescribeFileRow(paramRow As DataRow, paramWhatHappened As String) As String
            ' Builds one log line; for example "a.pdf (SSP id 12, used by Orders 42) - gone from
            ' SSP for good", or "(no SSP id)" when the row has no entry id.
            Dim strId As String = "no SSP id"
            If Not IsDBNull(paramRow("SSPEntryID")) Then strId = "SSP id " & paramRow("SSPEntryID").ToString()
            Dim strSource As String = String.Empty
            ' The source part is added only when the row's table has a SourceTableName column and
            ' the value is not NULL, so rows from result sets without that column still describe
            ' cleanly.
            If paramRow.Table.Columns.Contains("SourceTableName") AndAlso Not IsDBNull(paramRow("SourceTableName")) Then
                strSource = String.Format(", used by {0} {1}", paramRow("SourceTableName"), FieldText(paramRow, "SourceRecordID"))
            End If
            Return String.Format("{0} ({1}{2}) - {3}", FieldText(paramRow, "FileName"), strId, strSource, paramWhatHappened)
        End Function
    End Class
End Namespace

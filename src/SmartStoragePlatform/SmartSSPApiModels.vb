' Plain data classes carry login, backend, space-usage, file-entry, share-link,
' store-configuration and upload-result values for storage platform calls, and two exceptions
' report failed and timed-out calls. The only behaviour is SmartSSPSyncResult.ToString, which
' joins the sync counters into one summary line. List properties are created empty with each
' instance, so callers can add items without first checking for Nothing. Nullable properties keep
' an absent value apart from zero.
Namespace SmartStoragePlatform

#Region "DTOs"

    Public Class SspLoginInfo
        Property UserID As Integer
        Property Email As String
        Property Name As String
        Property AccessToken As String
        Property AccessTokenID As String
    End Class

    Public Class SspBackendInfo
        Property BackendID As String
        Property Driver As String
        Property IsDirectUpload As Boolean
    End Class

    Public Class SspBootstrapInfo
        Property OrganizationName As String
        Property LicenseExpiresAt As String
        ''' <summary>
        ''' Backends starts as an empty list, so a bootstrap with no backends gives Count zero
        ''' rather than Nothing; PreferredBackend has no initializer and stays Nothing until
        ''' assigned.
        ''' </summary>
        Property Backends As List(Of SspBackendInfo) = New List(Of SspBackendInfo)()
        Property PreferredBackend As SspBackendInfo
    End Class

    Public Class SspSpaceUsage
        Property UsedBytes As Long
        ''' <summary>
        ''' Being nullable, AvailableBytes can hold no value at all, which stays distinct from zero
        ''' free bytes.
        ''' </summary>
        Property AvailableBytes As Long?
    End Class

    Public Class SspFileEntry
        Property EntryID As Integer
        Property EntryHash As String
        Property Name As String
        Property EntryType As String
        Property DiskFileName As String
        Property Extension As String
        Property FileSize As Long
        Property MimeType As String
        ''' <summary>
        ''' An entry without a parent holds Nothing here rather than 0.
        ''' </summary>
        Property ParentID As Integer?
        Property Url As String
        Property DeletedAt As String
    End Class

    Public Class SspSyncEntryState
        Property EntryID As Integer
        Property DeletedAt As String
        ''' <summary>
        ''' This flag is kept beside DeletedAt, so an empty DeletedAt can be read one way when
        ''' marked known and another way when not.
        ''' </summary>
        Property DeletedAtKnown As Boolean
    End Class

    Public Class SspDuplicateInfo
        Property EntryID As Integer
        Property Name As String
        Property EntryHash As String
    End Class

    Public Class SmartSSPSyncResult

        Property CheckedCount As Integer
        Property AliveCount As Integer
        Property MarkedDeletedCount As Integer
        Property RecoveredCount As Integer
        Property RestoredCount As Integer
        Property StillDeletedCount As Integer
        Property MarkedFailedCount As Integer
        Property UnverifiableCount As Integer
        Property PurgedCount As Integer
        ''' <summary>
        ''' Both lists start empty, and ToString leaves them out, so they carry per-file detail that
        ''' the summary line does not show.
        ''' </summary>
        Property RemovedFiles As List(Of String) = New List(Of String)()
        Property ChangedFiles As List(Of String) = New List(Of String)()

        Public Overrides Function ToString() As String
            ' With CheckedCount 5, AliveCount 4, MarkedDeletedCount 1 and all other counts 0, this
            ' gives "Checked 5: 4 alive, 1 marked Deleted, 0 still deleted, …". The counts are
            ' only printed and are never checked to add up to CheckedCount.
            Return $"Checked {CheckedCount}: {AliveCount} alive, {MarkedDeletedCount} marked Deleted, {StillDeletedCount} still deleted, {RecoveredCount} recovered to Live, {RestoredCount} restored from trash to Live, {MarkedFailedCount} marked Failed, {UnverifiableCount} unverifiable (left unchanged), {PurgedCount} expired rows removed."
        End Function

    End Class

    Public Class SspShareLink
        Property LinkID As Integer
        Property LinkHash As String
        Property EntryID As Integer
        Property PublicUrl As String
        Property AllowDirect As Boolean
    End Class

    Public Class SspTestConnectionResult
        Property Email As String
        Property Name As String
        Property SpaceUsage As SspSpaceUsage
    End Class

    Public Class SmartSSPStoreInfo
        Property AcSSPStoreID As String
        Property AcSSPStoreDesc As String
        Property AcCompanyID As String
        Property SSPBaseUrl As String
        Property SSPApiPath As String
        Property SSPEmail As String
        Property SSPPassword As String
        Property AccessToken As String
        Property AccessTokenID As String
        Property SSPBackendID As String
        Property StorageType As String
        Property SSPUploadType As String
        ''' <summary>
        ''' Nothing here means no root folder is set, which stays distinct from folder ID 0.
        ''' </summary>
        Property SSPRootFolderID As Integer?
        ''' <summary>
        ''' An unset TimeoutSeconds is 0, and nothing in this class enforces a minimum.
        ''' </summary>
        Property TimeoutSeconds As Integer
        Property DuplicateFileAction As String
        Property SSPOrganizationName As String
    End Class

    Public Class SmartSSPUploadResult
        Property Success As Boolean
        Property UploadStatus As String
        Property AcSSPFileID As String
        ''' <summary>
        ''' Stays Nothing when no entry ID is known, for example when an upload did not succeed.
        ''' </summary>
        Property SSPEntryID As Integer?
        Property FileUrl As String
        Property SspUrl As String
        Property ErrorMessage As String
    End Class

#End Region

#Region "Custom Exceptions"

    Public Class SmartSSPApiException
        Inherits Exception

        Public ReadOnly Property StatusCode As Integer
        Public ReadOnly Property SSPMessage As String

        Public Sub New(statusCode As Integer, sspMessage As String)
            ' The constructor writes the backing fields of the read-only auto-properties. Status
            ' 404 with message "Not found" gives "SSP API error 404: Not found".
            MyBase.New($"SSP API error {statusCode}: {sspMessage}")
            Me._StatusCode = statusCode
            Me._SSPMessage = sspMessage
        End Sub
    End Class

    Public Class SmartSSPTimeoutException
        Inherits Exception

        Public Sub New(timeoutSeconds As Integer)
            ' The seconds value appears only in Message, with no property, so callers cannot read
            ' it back as a number.
            MyBase.New($"SSP call timed out after {timeoutSeconds}s - result unknown, the file may exist in SSP.")
        End Sub
    End Class

#End Region

End Namespace

Namespace SmartStoragePlatform

    ''' <summary>
    ''' One AcSSPFolderTag row as SmartSSPUploadHelper.EnsureFolderTagAsync hands it back: the tag,
    ''' its folder name and the SSP folder it resolved to.
    ''' </summary>
    Public Class SspFolderTagInfo
        Property AcSSPFolderTagID As String
        Property FolderName As String
        Property SSPFolderID As Integer?
    End Class

End Namespace

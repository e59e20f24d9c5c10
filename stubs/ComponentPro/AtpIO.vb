' Stand-in for Atp.IO (the transfer options of the Atp/ComponentPro file transfer library, not
' available here): the options that Atp.Net.Ftp's MoveFiles and Synchronize take.
Namespace Global.Atp.IO

    Public Enum FileTransferType
        Binary = 0
    End Enum

    Public Enum RecursionMode
        Files = 0
    End Enum

    Public Enum FileExistsResolveAction
        Overwrite = 1
    End Enum

    Public Enum SymlinksResolveAction
        Ignore = 0
    End Enum

    <Flags>
    Public Enum SearchConditionFileTypes
        Files = 1
        Directories = 2
    End Enum

    Public Class TransferOptions
        ''' <summary>
        ''' The stand-in moves the files directly in the folder (RecursionMode.Files) and no links
        ''' (SymlinksResolveAction.Ignore), the values the callers give. paramFlag1, paramFlag2 and
        ''' paramFlag3 are accepted and not used: its moves neither create nor delete folders.
        ''' </summary>
        Public Sub New(ByVal paramFlag1 As Boolean, ByVal paramRecursionMode As RecursionMode, ByVal paramFlag2 As Boolean, ByVal paramFileMask As String,
                       ByVal paramFileExistsResolveAction As FileExistsResolveAction, ByVal paramSymlinksResolveAction As SymlinksResolveAction, ByVal paramFlag3 As Boolean)
            FileMask = paramFileMask
            FileExistsResolveAction = paramFileExistsResolveAction
        End Sub

        ''' <summary>A wildcard mask such as "BrandMaster_*.csv" (* and ?).</summary>
        Friend ReadOnly Property FileMask As String
        Friend ReadOnly Property FileExistsResolveAction As FileExistsResolveAction
    End Class

    Public Class SearchConditions
        ''' <summary>With Directories, subfolders are synchronized too.</summary>
        Public Property FileTypes As SearchConditionFileTypes = SearchConditionFileTypes.Files
    End Class

    Public Class SyncOptions
        Public ReadOnly Property SearchConditions As New SearchConditions
    End Class

End Namespace

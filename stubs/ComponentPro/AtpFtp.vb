' Stand-in for Atp.Net.Ftp (the FTP client of the Atp/ComponentPro file transfer library, not
' available here). FluentFTP's FtpClient does the work: Connect keeps the host and port, and
' Authenticate logs in with the settings given so far.
Imports System.IO
Imports System.Text.RegularExpressions
Imports Atp.IO
Imports FluentFTP

Namespace Global.Atp.Net

    Public Class Ftp
        Implements IDisposable

        Private ReadOnly FClient As New FtpClient()

        Public Property Encoding As System.Text.Encoding
        ''' <summary>Kilobytes per second; 0 is no limit.</summary>
        Public Property MaxDownloadSpeed As Integer
        ''' <summary>Kilobytes per second; 0 is no limit.</summary>
        Public Property MaxUploadSpeed As Integer
        Public Property Passive As Boolean = True
        ''' <summary>Milliseconds; 0 keeps FluentFTP's defaults.</summary>
        Public Property Timeout As Integer
        Public Property KeepAliveDuringTransfer As Boolean
        ''' <summary>Seconds between keep-alive commands during a transfer.</summary>
        Public Property KeepAliveInterval As Integer
        Public Property TransferType As FileTransferType
        Public Property UseUtf8 As Boolean

        ''' <summary>
        ''' In this stub Connect only stores the host and port and opens no connection, unlike
        ''' Atp.Net.Ftp, whose Connect connects to the server before Authenticate logs in. Here the
        ''' connection is opened at the end of Authenticate, which also copies the properties set so
        ''' far into FluentFTP, so a property changed after Authenticate does not reach the session.
        ''' </summary>
        Public Sub Connect(ByVal paramHost As String, ByVal paramPort As Integer)
            FClient.Host = paramHost
            FClient.Port = paramPort
        End Sub

        Public Sub Authenticate(ByVal paramUserName As String, ByVal paramPassword As String)
            FClient.Credentials = New System.Net.NetworkCredential(paramUserName, paramPassword)
            If UseUtf8 Then
                FClient.Encoding = System.Text.Encoding.UTF8
            ElseIf Encoding IsNot Nothing Then
                FClient.Encoding = Encoding
            End If
            FClient.Config.DataConnectionType = If(Passive, FtpDataConnectionType.AutoPassive, FtpDataConnectionType.AutoActive)
            If Timeout > 0 Then
                FClient.Config.ConnectTimeout = Timeout
                FClient.Config.ReadTimeout = Timeout
                FClient.Config.DataConnectionConnectTimeout = Timeout
                FClient.Config.DataConnectionReadTimeout = Timeout
            End If
            FClient.Config.DownloadRateLimit = CUInt(Math.Max(0, MaxDownloadSpeed))
            FClient.Config.UploadRateLimit = CUInt(Math.Max(0, MaxUploadSpeed))
            FClient.Config.NoopInterval = If(KeepAliveDuringTransfer, KeepAliveInterval * 1000, 0)
            FClient.Connect()
        End Sub

        Public Sub Disconnect()
            FClient.Disconnect()
        End Sub

        Public Function DirectoryExists(ByVal paramPath As String) As Boolean
            Return FClient.DirectoryExists(paramPath)
        End Function

        Public Sub CreateDirectory(ByVal paramPath As String)
            FClient.CreateDirectory(paramPath)
        End Sub

        Public Sub Rename(ByVal paramPath As String, ByVal paramNewPath As String)
            FClient.Rename(paramPath, paramNewPath)
        End Sub

        Public Sub UploadFile(ByVal paramLocalFile As String, ByVal paramRemoteFile As String)
            FClient.UploadFile(paramLocalFile, paramRemoteFile, FtpRemoteExists.Overwrite)
        End Sub

        ''' <summary>Moves the files of the folder that match the options' mask into paramDestination.</summary>
        Public Sub MoveFiles(ByVal paramSource As String, ByVal paramDestination As String, ByVal paramOptions As TransferOptions)
            Dim myExists As FtpRemoteExists = If(paramOptions.FileExistsResolveAction = FileExistsResolveAction.Overwrite, FtpRemoteExists.Overwrite, FtpRemoteExists.Skip)
            For Each myItem As FtpListItem In MatchingFiles(paramSource, paramOptions.FileMask)
                FClient.MoveFile(CombineRemote(paramSource, myItem.Name), CombineRemote(paramDestination, myItem.Name), myExists)
            Next
        End Sub

        ''' <summary>Downloads the files of the folder that match the mask into the local folder, overwriting.</summary>
        Public Sub DownloadFiles(ByVal paramSource As String, ByVal paramLocalFolder As String, ByVal paramFileMask As String)
            For Each myItem As FtpListItem In MatchingFiles(paramSource, paramFileMask)
                FClient.DownloadFile(Path.Combine(paramLocalFolder, myItem.Name), CombineRemote(paramSource, myItem.Name), FtpLocalExists.Overwrite)
            Next
        End Sub

        ''' <summary>
        ''' With paramFromRemote, brings the local folder up to date with the remote one: a remote
        ''' file missing locally, of another size or newer is downloaded (subfolders too when the
        ''' options include Directories). Otherwise the remote folder is brought up to date from
        ''' the local one.
        ''' </summary>
        Public Sub Synchronize(ByVal paramRemoteFolder As String, ByVal paramLocalFolder As String, ByVal paramFromRemote As Boolean, ByVal paramOptions As SyncOptions)
            If Not paramFromRemote Then
                FClient.UploadDirectory(paramLocalFolder, paramRemoteFolder, FtpFolderSyncMode.Update, FtpRemoteExists.Overwrite)
                Return
            End If
            DownloadNewer(paramRemoteFolder, paramLocalFolder, (paramOptions.SearchConditions.FileTypes And SearchConditionFileTypes.Directories) <> 0)
        End Sub

        Private Sub DownloadNewer(ByVal paramRemoteFolder As String, ByVal paramLocalFolder As String, ByVal paramRecursive As Boolean)
            Directory.CreateDirectory(paramLocalFolder)
            For Each myItem As FtpListItem In FClient.GetListing(paramRemoteFolder)
                Dim strRemote As String = CombineRemote(paramRemoteFolder, myItem.Name)
                Dim strLocal As String = Path.Combine(paramLocalFolder, myItem.Name)
                If myItem.Type = FtpObjectType.Directory AndAlso paramRecursive Then
                    DownloadNewer(strRemote, strLocal, True)
                ElseIf myItem.Type = FtpObjectType.File Then
                    Dim myLocal As New FileInfo(strLocal)
                    If Not myLocal.Exists OrElse myLocal.Length <> myItem.Size OrElse (myItem.Modified <> DateTime.MinValue AndAlso myLocal.LastWriteTime < myItem.Modified) Then
                        FClient.DownloadFile(strLocal, strRemote, FtpLocalExists.Overwrite)
                        If myItem.Modified <> DateTime.MinValue Then File.SetLastWriteTime(strLocal, myItem.Modified)
                    End If
                End If
            Next
        End Sub

        Private Function MatchingFiles(ByVal paramFolder As String, ByVal paramFileMask As String) As List(Of FtpListItem)
            Dim myPattern As New Regex("^" & Regex.Escape(If(String.IsNullOrEmpty(paramFileMask), "*", paramFileMask)).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase)
            Dim myFiles As New List(Of FtpListItem)
            For Each myItem As FtpListItem In FClient.GetListing(paramFolder)
                If myItem.Type = FtpObjectType.File AndAlso myPattern.IsMatch(myItem.Name) Then myFiles.Add(myItem)
            Next
            Return myFiles
        End Function

        Private Shared Function CombineRemote(ByVal paramFolder As String, ByVal paramName As String) As String
            Return paramFolder.TrimEnd("/"c) & "/" & paramName
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            FClient.Dispose()
        End Sub

    End Class

End Namespace

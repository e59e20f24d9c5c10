' Stand-in for ComponentPro.Net.Sftp (the SFTP client of the ComponentPro file transfer library,
' not available here). SSH.NET's SftpClient does the work: Connect keeps the host and port, and
' Authenticate logs in with a password.
Imports System.IO
Imports Renci.SshNet

Namespace Global.ComponentPro.Net

    Public Class Sftp
        Implements IDisposable

        Private FHost As String
        Private FPort As Integer = 22
        Private FClient As SftpClient

        Public Property Encoding As System.Text.Encoding

        Public Sub Connect(ByVal paramHost As String, ByVal paramPort As Integer)
            FHost = paramHost
            FPort = paramPort
        End Sub

        Public Sub Authenticate(ByVal paramUserName As String, ByVal paramPassword As String)
            If FClient IsNot Nothing Then FClient.Dispose()
            FClient = New SftpClient(FHost, FPort, paramUserName, paramPassword)
            If Encoding IsNot Nothing Then FClient.ConnectionInfo.Encoding = Encoding
            FClient.Connect()
        End Sub

        Public Sub Disconnect()
            If FClient IsNot Nothing Then FClient.Disconnect()
        End Sub

        Public Function DirectoryExists(ByVal paramPath As String) As Boolean
            Return FClient.Exists(paramPath) AndAlso FClient.GetAttributes(paramPath).IsDirectory
        End Function

        Public Sub UploadFile(ByVal paramLocalFile As String, ByVal paramRemoteFile As String)
            Using myStream As FileStream = File.OpenRead(paramLocalFile)
                FClient.UploadFile(myStream, paramRemoteFile, True)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If FClient IsNot Nothing Then FClient.Dispose()
        End Sub

    End Class

End Namespace

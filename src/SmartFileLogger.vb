' Appends timestamped activity lines to a daily text file in a Log folder beside the application,
' but only when SmartClientEmbeddedDB.Instance.EnableLogFile is "Y"; Instance creates one shared
' logger on first use.
Imports System.IO

Public Class SmartFileLogger
    Private LOG_DIRECTORY As String = String.Format("{0}\{1}\", My.Application.Info.DirectoryPath, "Log")
    Private Shared FInstance As SmartFileLogger
    Shared Function Instance() As SmartFileLogger
        If FInstance Is Nothing Then
            FInstance = New SmartFileLogger
        End If

        Return FInstance
    End Function

    Public Sub WriteToLog(ByVal msg As String, ByVal title As String)
        If SmartClientEmbeddedDB.Instance.EnableLogFile = "Y" Then
            If Not Directory.Exists(LOG_DIRECTORY) Then
                Directory.CreateDirectory(LOG_DIRECTORY)
            End If

            ' The file name changes with the local date, so each day gets its own file.
            Dim logFile = "Activity_Log_" & Now.ToString("yyyy-MM-dd") & ".txt"
            ' Opening with OpenOrCreate and closing at once only ensures the file exists before
            ' the append below.
            Using fs As New FileStream(LOG_DIRECTORY & logFile, FileMode.OpenOrCreate, FileAccess.ReadWrite)
                Using sw As New StreamWriter(fs)
                    sw.Close()
                End Using
                fs.Close()
            End Using

            Using fs As New FileStream(LOG_DIRECTORY & logFile, FileMode.Append, FileAccess.Write)
                Using sw As New StreamWriter(fs)
                    ' Each entry is one line: local time, title and message, separated by " - ".
                    sw.Write($"{DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")} - {title} - {msg}" & vbCrLf)
                    sw.Close()
                End Using
                fs.Close()
            End Using
        End If
    End Sub
End Class

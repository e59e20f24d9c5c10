' Turns an exception into diagnostic text: the full ToString output, a blank line and the message,
' then for a WebException its status and, when present, the server's response body. GetInstance
' hands out one shared instance created on first use.
Imports System.Net
Imports System.Text
Imports System.IO

Public Class GivadoException
    Private Shared _instance As GivadoException
    Public Function HandleExceptionMessage(ex As Exception) As String
        Dim sb = New StringBuilder(ex.ToString)
        sb.AppendLine()
        sb.AppendLine(ex.Message)
        HandleWebException(ex, sb)
        Return sb.ToString
    End Function
    Public Function HandleWebException(ex As Exception, sb As StringBuilder) As String
        Dim we As WebException = TryCast(ex, WebException)
        If (we IsNot Nothing) Then
            sb.AppendLine()
            sb.AppendLine("Status: " & we.Status.ToString())
            ' ContentLength is -1 when the length is unknown, so such responses, and empty ones,
            ' add no body line.
            If we.Response IsNot Nothing AndAlso we.Response.ContentLength > 0 Then
                Dim responseBody As String = ""
                Using reader As New StreamReader(we.Response.GetResponseStream())
                    responseBody = reader.ReadToEnd()
                End Using
                we.Response.Close()
                sb.AppendLine("Response body: " & responseBody)
            End If
        End If
    End Function
    Shared Function GetInstance() As GivadoException
        If _instance Is Nothing Then
            _instance = New GivadoException()
        End If
        Return _instance
    End Function
End Class

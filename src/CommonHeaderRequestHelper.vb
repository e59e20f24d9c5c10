''' <summary>
''' Builds message IDs and their date and time parts from a supplied DateTime rather than reading
''' the clock. GetMessageId joins the sender with three fixed-width pieces, separated by
''' underscores, and each piece comes from its own public formatter.
''' </summary>
Public Module CommonHeaderRequestHelper

    Public Function GetMessageId(ByVal sendSystem As String, ByVal dateNow As DateTime) As String
        Dim werDateNow As String = GetDateNowDateFormat(dateNow)
        Dim werTimeNow As String = GetDateNowTimeFormat(dateNow)
        Dim werMillisecondsNow As String = GetDateNowMillisecondsFormat(dateNow)
        ' Example: sender "ABC" at 14:05:09.042 gives "ABC_" + yyyyMMdd + "_140509_042". HH is
        ' 24-hour and fff is zero-padded milliseconds.
        Dim result As String = $"{sendSystem}_{werDateNow}_{werTimeNow}_{werMillisecondsNow}"
        Return result
    End Function
    Public Function GetDateNowDateFormat(ByVal dateNow As DateTime) As String
        Dim result As String = dateNow.ToString("yyyyMMdd")
        Return result
    End Function
    Public Function GetDateNowTimeFormat(ByVal dateNow As DateTime) As String
        Dim result As String = dateNow.ToString("HHmmss")
        Return result
    End Function
    Public Function GetDateNowMillisecondsFormat(ByVal dateNow As DateTime) As String
        Dim result As String = dateNow.ToString("fff")
        Return result
    End Function
End Module

Imports Newtonsoft.Json

''' <summary>
''' Holds the outcome of one partner-key request to the gateway, with the HTTP status, timing,
''' returned key data and a retry delay. The Outcome value drives all three text forms: UserMessage
''' builds the full wording for a user, StatusText builds a short status capped at 200 characters,
''' and LogLine builds a one-line record that leaves out the key. IsSuccess is true only for the
''' Success outcome, and ToString returns the log line.
''' </summary>
Public NotInheritable Class SmartShopeePartnerKeyResult

    ''' <summary>
    ''' The default is not Success, so a result left unfilled never reads as a retrieved key.
    ''' </summary>
    Public Property Outcome As SmartShopeePartnerKeyOutcome = SmartShopeePartnerKeyOutcome.UnexpectedStatus

    ''' <summary>
    ''' Zero when no HTTP reply was received, in which case LogLine prints "none". StatusText prints
    ''' this number only for TokenNotAccepted and for outcomes that fall to Case Else. UserMessage
    ''' prints it only for Case Else.
    ''' </summary>
    Public Property StatusCode As Integer
    Public Property Environment As String = String.Empty
    Public Property DurationMs As Long

    Public Property Revision As String = String.Empty
    Public Property PartnerID As String = String.Empty
    ''' <summary>
    ''' The partner key is kept out of JSON serialization.
    ''' </summary>
    <JsonIgnore>
    Public Property PartnerKey As String = String.Empty
    Public Property ExpireTime As Date

    ''' <summary>
    ''' Read only by UserMessage for the RateLimited outcome, where it is shown as the number of
    ''' seconds until the next attempt.
    ''' </summary>
    Public Property RetryAfterSeconds As Integer

    ''' <summary>
    ''' Free-form reason text placed into the NotConfigured, NetworkError and InvalidResponse
    ''' wording. It has no length limit here, which is why StatusText truncates its result.
    ''' </summary>
    Public Property Detail As String = String.Empty

    Public ReadOnly Property IsSuccess As Boolean
        Get
            Return Me.Outcome = SmartShopeePartnerKeyOutcome.Success
        End Get
    End Property

    Public Function UserMessage() As String
        ' Each known outcome gets fixed wording. Any other value, including the default
        ' UnexpectedStatus, falls to Case Else and reports StatusCode instead.
        Select Case Me.Outcome
            Case SmartShopeePartnerKeyOutcome.Success
                Return "Smart partner key retrieved from the gateway (revision " & Me.Revision & ")."
            Case SmartShopeePartnerKeyOutcome.NotConfigured
                Return "Smart partner key: " & Me.Detail & ". Contact Smart support to set the Smart SSO Gateway token in AcSSOP (the company's own row, or the all-companies row '*'), or to switch the company back to SEP."
            Case SmartShopeePartnerKeyOutcome.TokenNotAccepted
                Return SmartShopeePartnerKeyGateway.TOKEN_NOT_ACCEPTED_MESSAGE
            Case SmartShopeePartnerKeyOutcome.RateLimited
                Return "Smart partner key: the gateway is rate limiting the token in use (HTTP 429). The cached partner key is kept; the next attempt waits " & Me.RetryAfterSeconds.ToString() & " seconds."
            Case SmartShopeePartnerKeyOutcome.GatewayNotReady
                Return "Smart partner key: the gateway's partner settings are incomplete (HTTP 503). The cached partner key is kept and is retried at the next refresh."
            Case SmartShopeePartnerKeyOutcome.NetworkError
                Return "Smart partner key: cannot reach the gateway (" & Me.Detail & "). The cached partner key is kept and is retried at the next refresh."
            Case SmartShopeePartnerKeyOutcome.RequestRejected
                Return "Smart partner key: the gateway refused DynaMod's request (HTTP 422). The cached partner key is kept; contact Smart support."
            Case SmartShopeePartnerKeyOutcome.InvalidResponse
                Return "Smart partner key: the gateway's reply is not valid (" & Me.Detail & "). The cached partner key is kept; contact Smart support."
            Case Else
                Return "Smart partner key: unexpected gateway reply (HTTP " & Me.StatusCode.ToString() & "). The cached partner key is kept and is retried at the next refresh."
        End Select
    End Function

    Public Function StatusText() As String
        Dim vText As String
        Select Case Me.Outcome
            Case SmartShopeePartnerKeyOutcome.Success
                vText = "200 OK"
            Case SmartShopeePartnerKeyOutcome.NotConfigured
                vText = "not sent: " & Me.Detail
            Case SmartShopeePartnerKeyOutcome.TokenNotAccepted
                ' Unlike the other HTTP outcomes, which print a fixed code, this one prints
                ' whatever StatusCode holds.
                vText = Me.StatusCode.ToString(Globalization.CultureInfo.InvariantCulture) & " token not accepted"
            Case SmartShopeePartnerKeyOutcome.RateLimited
                vText = "429 rate limited"
            Case SmartShopeePartnerKeyOutcome.GatewayNotReady
                vText = "503 partner settings incomplete"
            Case SmartShopeePartnerKeyOutcome.NetworkError
                vText = "no reply: " & Me.Detail
            Case SmartShopeePartnerKeyOutcome.RequestRejected
                vText = "422 request refused"
            Case SmartShopeePartnerKeyOutcome.InvalidResponse
                ' InvalidResponse is set only by body parsing, which Fetch runs only on HTTP 200.
                vText = "200 invalid reply: " & Me.Detail
            Case Else
                vText = Me.StatusCode.ToString(Globalization.CultureInfo.InvariantCulture) & " unexpected reply"
        End Select
        ' Status text is capped at 200 characters. Detail text can carry long reasons.
        If vText.Length > 200 Then
            ' For example, a NetworkError whose Detail is 250 characters gives 10 + 250 = 260
            ' characters, which is cut to the first 200.
            vText = vText.Substring(0, 200)
        End If
        Return vText
    End Function

    Public Function LogLine() As String
        Dim vStatusText As String = "none"
        ' A StatusCode of 0 means no HTTP reply was received, for example when the request was not
        ' sent or a network error occurred.
        If Me.StatusCode > 0 Then
            vStatusText = Me.StatusCode.ToString(Globalization.CultureInfo.InvariantCulture)
        End If

        ' A Revision that is empty or Nothing is logged as "-", so the revision field is never
        ' blank.
        Dim vRevision As String = Me.Revision
        If String.IsNullOrEmpty(vRevision) Then
            vRevision = "-"
        End If

        ' Invariant culture keeps the numbers free of locale group separators, so 1234 is written
        ' as "1234 ms". The line holds no PartnerID, PartnerKey or Detail text.
        Return String.Format(Globalization.CultureInfo.InvariantCulture,
                             "Smart partner key gateway: HTTP {0}, environment={1}, {2} ms, revision={3}",
                             vStatusText, Me.Environment, Me.DurationMs, vRevision)
    End Function

    ''' <summary>
    ''' Returns the log line, which holds no partner key, so logging the object does not write the
    ''' key.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.LogLine()
    End Function

End Class

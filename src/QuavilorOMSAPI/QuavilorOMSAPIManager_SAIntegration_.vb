Imports ValbeRo.QuavilorOMSAPI.POCO

Namespace QuavilorOMSAPI
Partial Public Class QuavilorOMSAPIManager


    '****************** SASF-30647: R1 SW Build/CP :: Account Connection Setup : API Availability Setups for non-supporting country code ************ 
    ' PHASE 1 : Account Linking 
#Region "[getAllTokens]"
    ''' <summary>
    ''' Overview
    '''The Interface is provided by SSD. 
    '''OTS needs Access Token, Refresh Token from Response data and OTS should send Refresh Token.
    ''' End point: It supports only AMERICA, KOREA, BRAZIL, CHINA
    ''' </summary>
    ''' <param name="username"></param>
    ''' <returns></returns>
    Public Async Function GetAllToken(username As String, password As String) As Task(Of POCO.GetAllTokens_Response)
        ' The token pair comes back only in the result and is never stored on this manager, so the
        ' caller must copy the access token into AccessToken before calling the other methods.
        Dim request = New Request.GetAllTokenRequest(Me.BaseUrl, Me.SendSystem)
        Dim result = Await request.DoRequest(username, password)
        Return result
    End Function
#End Region

    ' PHASE 2: SSUP sends POS token to OTS
#Region "ReceivePosToken"
    ''' <summary>
    '''  OTS Receives the POS_Token that is sent from SSD. 
    '''  OTS should exchange access token with SSD by the Token Refresh after the POS_Token is received.  
    ''' </summary>
    Public Async Function ReceivePOSToken(POS_Token As String) As Task(Of POCO.ReceivePOSToken_Response)
        ' Sends AccessToken exactly as it is currently set, so GetAllToken's access token should
        ' be assigned to it first.
        Dim request = New Request.ReceivePOSTokenRequest(Me.BaseUrl, Me.SendSystem, Me.AccessToken)
        Dim result = Await request.DoRequest(POS_Token)
        Return result
    End Function
#End Region

    ' SASF-31046
#Region "[Refresh Token]"
    ''' <summary>
    '''  Exchange the access token with SSD after OTS receive POS_Token
    ''' </summary>

    Public Async Function RefreshAccessToken(refreshToken As String) As Task(Of POCO.RefreshToken_Response)
        ' Sends no access token. The renewed token is only returned, so the caller must write it
        ' into AccessToken before later calls will use it.
        Dim request = New Request.RefreshTokenRequest(Me.BaseUrl, Me.SendSystem)
        Dim result = Await request.DoRequest(refreshToken)
        Return result
    End Function
#End Region

    'SASF-31432
#Region "[Send Available Stock]"
    '*********************** SASF-34460: R1 SW Build/CP :: Inventory Health KPI : Inventory Count Update API (http://developer-pre.quavilor.com/sial/partners-inventorycount-api/main/ 

    ''' <summary>
    ''' Overview 
    '''[Inventory: SendAvailableStock] may be sent to SSD, based on seller’s request, notifying of real-time inventory count.. 
    '''If the access token is expired, an error will be returned. OTS should refresh the expired access token. 
    ''' </summary>
    Public Async Function SendAvailableStock(requestBody As POCO.SendAvailableStock_RequestBody) As Task(Of POCO.SendAvailableStock_Response)
        ' Fails before any network call when the token is null, empty or whitespace. This throws a
        ' DataException rather than a web exception.
        If String.IsNullOrWhiteSpace(Me.AccessToken) = True Then
            Throw New System.Data.DataException("Access Token is missing")
        End If

        Dim request = New Request.SendAvailableStockRequest(Me.BaseUrl, Me.SendSystem, Me.AccessToken)
        Dim result = Await request.DoRequest(requestBody)
        Return result
    End Function

#End Region
End Class
End Namespace

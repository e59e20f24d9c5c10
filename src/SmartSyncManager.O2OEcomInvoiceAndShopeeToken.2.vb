' Refreshes access credentials for the Lazada, Shopee and Boost integrations, and runs two
' data-interface jobs for the sync manager. The two interface functions give the manager's
' progress bar, label and error log to a process object, run it against FAcDBConnection, and then
' copy the log back. Each refresh function loads store rows through the caller's connection and
' calls the service once per row. It writes the returned tokens back through a stored procedure or
' an UPDATE, and returns newline-separated identifiers or error text for the stores that failed.
' An empty return string means no failure was recorded.
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json
Imports SmartAccLibrary
Imports SmartAccLibrary.SmartAcc.Security
Imports BoostApiSDK
Imports ValbeRo.SmartShopee.V2
Imports ValbeRo.SmartShopee.V2.POCO
Partial Public Class SmartSyncManager


    ''' <summary>
    ''' Returns True only when RunProcess finishes without throwing. Any exception is swallowed and
    ''' reported as False. In that case the process object's SyncErrorLog is not copied back, so
    ''' entries it added during the failed run are not kept.
    ''' </summary>
    Public Function DoProcess_Norneno_Sales_Data_Interface() As Boolean
        Dim result As Boolean = False

        Try

            Dim myProcessObject As New Process_Norneno_Sales_Data_Interface
            myProcessObject.pbarMaster = pbarMaster
            myProcessObject.lblProgress = lblProgress
            myProcessObject.SyncErrorLog = SyncErrorLog
            myProcessObject.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            ' The process object may add to or replace its log while running, so reading it back
            ' keeps the manager's SyncErrorLog current for later steps.
            SyncErrorLog = myProcessObject.SyncErrorLog
            myProcessObject = Nothing

            result = True
        Catch ex As System.Exception
            result = False
        Finally

        End Try

        Return result

    End Function
    ''' <summary>
    ''' Follows the same pattern as the sales interface for the inventory snapshot process object,
    ''' with the same True/False result and log copy-back.
    ''' </summary>
    Public Function DoProcess_Norneno_Inventory_Snapshot_Data_Interface() As Boolean
        Dim result As Boolean = False

        Try

            Dim myProcessObject As New Process_Norneno_Inventory_Snapshot_Data_Interface
            myProcessObject.pbarMaster = pbarMaster
            myProcessObject.lblProgress = lblProgress
            myProcessObject.SyncErrorLog = SyncErrorLog
            myProcessObject.RunProcess(FAcDBConnection, MySyncTriggerMethod)
            SyncErrorLog = myProcessObject.SyncErrorLog
            myProcessObject = Nothing

            result = True
        Catch ex As System.Exception
            result = False
        Finally

        End Try

        Return result

    End Function
    ''' <summary>
    ''' Requests a new Lazada token pair for every store row that has an AcLazadaStoreID and saves
    ''' it with pfAcLazadaStoreRefreshToken. Stores whose refresh fails add their ID to the returned
    ''' text. The connection must already be open, because ExecuteNonQuery is called on it directly
    ''' while Fill would open it by itself.
    ''' </summary>
    Function DoProcess_Refresh_Lazada_Sync_Access_Token(ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim myConnection As SqlClient.SqlConnection
        myConnection = paramConnection

        Dim myTable As New DataTable
        Using MyAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM AcLazadaStore WHERE AcLazadaStoreID IS NOT NULL", myConnection)
            MyAdapter.Fill(myTable)

            ' Lets the form handle pending messages after the table load, before the loop starts
            ' making one network call per store.
            Application.DoEvents()
        End Using

        Dim I As Integer = 0
        Dim errMsg As New System.Text.StringBuilder
        ' The index is advanced by hand, and each branch adds one, so each loaded row gets exactly
        ' one refresh attempt.
        While I < myTable.Rows.Count

            Dim currRow As DataRow = myTable.Rows(I)
            Dim rowStore As New SmartLazadaOPStore(currRow)
            Dim myLazadaManager As New SmartLazadaOPManager(rowStore)

            Dim respRefreshAccessToken As SmartLazadaOP_SystemAPI_RefreshAccessToken = Nothing
            Dim errResponse As SmartLazadaOP_ErrorResponse = Nothing
            Dim curlPostApi As String = String.Empty
            Dim resultPostApi As String = String.Empty

            If myLazadaManager.GetRefreshToken(respRefreshAccessToken, errResponse, curlPostApi, resultPostApi) Then
                Dim strSQLUPD As String = "pfAcLazadaStoreRefreshToken"
                Dim myCommand As New SqlClient.SqlCommand(strSQLUPD, myConnection)
                Dim param As SqlClient.SqlParameterCollection = myCommand.Parameters
                With myCommand
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 600

                    param.AddWithValue("LazadaAccessToken", respRefreshAccessToken.Access_Token)
                    param.AddWithValue("AccessTokenExpireIn", respRefreshAccessToken.Expires_In)
                    param.AddWithValue("AccessTokenDateGenerated", Now)
                    ' The expiry is the current time plus the lifetime in seconds. For example,
                    ' Expires_In of 604800 gives a date seven days later. Each Now call reads the
                    ' clock again, so the generated and expiry dates can differ by a few ticks.
                    param.AddWithValue("AccessTokenDateExpiry", Now.AddSeconds(respRefreshAccessToken.Expires_In))

                    param.AddWithValue("RefreshToken", respRefreshAccessToken.Refresh_token)
                    param.AddWithValue("RefreshTokenExpireIn", respRefreshAccessToken.Refresh_expires_in)
                    param.AddWithValue("RefreshTokenDateGenerated", Now)
                    param.AddWithValue("RefreshTokenExpiryDate", Now.AddSeconds(respRefreshAccessToken.Refresh_expires_in))

                    param.AddWithValue("AccessTokenCountry", respRefreshAccessToken.Country)
                    param.AddWithValue("AccessTokenAccount", respRefreshAccessToken.Account)
                    ' Only the first entry of Country_user_info_list is saved. If the list is
                    ' empty, Item(0) throws, nothing here catches it, and the stores after this
                    ' one are not processed.
                    param.AddWithValue("AccessTokenSellerID", respRefreshAccessToken.Country_user_info_list.Item(0).seller_id)
                    param.AddWithValue("AccessTokenUserID", respRefreshAccessToken.Country_user_info_list.Item(0).user_id)
                    param.AddWithValue("AccessTokenShortCode", respRefreshAccessToken.Country_user_info_list.Item(0).short_code)

                    ' The store and company IDs from the loaded row tell the procedure which store
                    ' record receives the new tokens.
                    param.AddWithValue("AcLazadaStoreID", currRow.Item("AcLazadaStoreID").ToString())
                    param.AddWithValue("AcCompanyID", currRow.Item("AcCompanyID").ToString())

                    myCommand.ExecuteNonQuery()
                    I += 1
                End With
            Else
                If I < myTable.Rows.Count Then
                    I += 1
                    errMsg.AppendLine(currRow.Item("AcLazadaStoreID").ToString())
                Else
                    Exit While
                End If
            End If
        End While

        Return errMsg.ToString()

    End Function
    ''' <summary>
    ''' Refreshes the Shopee access token for every active store. When a store's partner key has
    ''' expired, a new key is fetched first, saved, and copied onto the in-memory rows before the
    ''' token refresh. Failed stores add their ID, or a formatted API error, to the returned text.
    ''' </summary>
    Function DoProcess_Refresh_Shopee_Sync_Access_Token(ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim myConnection As SqlClient.SqlConnection
        myConnection = paramConnection

        Dim myTable As New DataTable
        Using MyAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM AcShopeeStore WHERE AcShopeeStoreID IS NOT NULL AND IsActive = 'Y'", myConnection)
            MyAdapter.Fill(myTable)

            Application.DoEvents()
        End Using

        Dim I As Integer = 0
        Dim errMsg As New System.Text.StringBuilder
        While I < myTable.Rows.Count

            Dim currRow As DataRow = myTable.Rows(I)
            Dim rowStore As New SmartShopeeOPStoreV2(currRow)
            Dim myShopeeManagerV2 As New SmartShopeeOPManagerV2(rowStore.ShopeeAPIURL, rowStore.ShopeePartnerID, rowStore.ShopeePartnerKey, rowStore.ShopeeShopID)
            ' Only ShopeeV2OPAPI_WebException is caught and turned into a message. Any other
            ' exception leaves the function and skips the remaining stores.
            Try
                'Check Shopee Partner Key


                If Now > currRow("ShopeePartnerKeyDateExpire") Then
                    'GENERATE AND UPDATE Shopee Partner Key
                    Dim myIsSandbox As Boolean = False
                    ' Reached when the current time is past ShopeePartnerKeyDateExpire. A store
                    ' whose ID contains ***SANDBOX*** asks for the sandbox key. Any other store
                    ' asks for the live key.
                    Dim mySmartShopeeOPHelperV2 As New SmartShopeeOPHelperV2
                    If currRow("AcShopeeStoreID").ToString().Contains("***SANDBOX***") Then
                        myIsSandbox = True
                    End If
                    Dim PartnerKeyResponse As New Authorization_GetPartnerKey_Response
                    PartnerKeyResponse = mySmartShopeeOPHelperV2.GetShopeeLivePartnerKey(myIsSandbox, myConnection)
                    ' If the payload is missing or its key is empty, the old partner key and
                    ' manager stay in place, and the token refresh below still runs with them.
                    If Not PartnerKeyResponse.payload Is Nothing Then
                        If PartnerKeyResponse.payload.shopeePartnerKey.ToString() <> String.Empty Then
                            Dim myPayloadPKY As PartnerKeyPayload = PartnerKeyResponse.payload
                            ' The partner ID and key in the payload are encrypted. They are
                            ' decrypted with the key and IV held in SmartAccSecureKey before they
                            ' are saved or used.
                            Dim myEncryptHelper As New SmartAccLibrary.SmartAcc.Security.SmartAccSecurity(SmartAccSecureKey.SmartTripleDesKey, SmartAccSecureKey.SmartTripleDesIV)

                            Dim decryptedShopeePartnerID As String = myEncryptHelper.Decrypt(myPayloadPKY.shopeePartnerID)

                            Dim decryptedShopeePartnerKey As String = myEncryptHelper.Decrypt(myPayloadPKY.shopeePartnerKey)
                            Dim shopeePartnerKeyExpireTime As DateTime = Convert.ToDateTime(myPayloadPKY.shopeePartnerKeyExpireTime.ToString())

                            ' SymeTra builds the statement and its parameters. The text it
                            ' generates is then run as a plain text command on the caller's
                            ' connection.
                            Dim cmdUpdatePartnerKey As New SymeTra("EXEC dbo.pfAcShopeeStoreUpdatePartnerKey @ShopeePartnerID#s, @ShopeePartnerKey#s, @ShopeePartnerKeyDateExpire#t, @IsSandbox#s, @UserID#s, @AcCompanyID#s")

                            With cmdUpdatePartnerKey

                                .SetParameter("ShopeePartnerID", decryptedShopeePartnerID, True)

                                .SetParameter("ShopeePartnerKey", decryptedShopeePartnerKey, True)
                                .SetParameter("ShopeePartnerKeyDateExpire", shopeePartnerKeyExpireTime)

                                If myIsSandbox = True Then
                                    .SetParameter("IsSandbox", "Y", True)
                                Else
                                    .SetParameter("IsSandbox", "N", True)
                                End If

                                .SetParameter("AcCompanyID", currRow("AcCompanyID").ToString(), True)
                                .SetParameter("UserID", "SMART", True)

                            End With

                            Dim myCMD As New SqlClient.SqlCommand(cmdUpdatePartnerKey.GenerateScript(False), paramConnection)
                            myCMD.CommandType = CommandType.Text
                            myCMD.CommandTimeout = 600
                            myCMD.ExecuteNonQuery()


                            ' The new key applies to every store in the same mode. All loaded rows
                            ' with the matching sandbox or live mode get the new values, so later
                            ' rows in this loop see a future expiry date and do not fetch the key
                            ' again.
                            For Each MyRow As DataRow In myTable.Rows


                                Dim CurrAcShopeeStoreID As String = MyRow("AcShopeeStoreID").ToString()

                                MyRow.BeginEdit()

                                If myIsSandbox = True AndAlso CurrAcShopeeStoreID.Contains("***SANDBOX***") Then
                                    MyRow("ShopeePartnerID") = decryptedShopeePartnerID
                                    MyRow("ShopeePartnerKey") = decryptedShopeePartnerKey
                                    MyRow("ShopeePartnerKeyDateExpire") = shopeePartnerKeyExpireTime
                                ElseIf myIsSandbox = False AndAlso Not CurrAcShopeeStoreID.Contains("***SANDBOX***") Then
                                    MyRow("ShopeePartnerID") = decryptedShopeePartnerID
                                    MyRow("ShopeePartnerKey") = decryptedShopeePartnerKey
                                    MyRow("ShopeePartnerKeyDateExpire") = shopeePartnerKeyExpireTime
                                End If



                                MyRow.EndEdit()

                            Next
                            ' AcceptChanges only commits the edits in memory. The database was
                            ' already updated by the procedure above, and this table is not
                            ' written back.
                            myTable.AcceptChanges()

                            ' The store and manager are rebuilt from the edited row and the
                            ' decrypted credentials, so the token refresh below signs with the new
                            ' partner key.
                            rowStore = New SmartShopeeOPStoreV2(currRow)
                            myShopeeManagerV2 = New SmartShopeeOPManagerV2(rowStore.ShopeeAPIURL, decryptedShopeePartnerID, decryptedShopeePartnerKey, rowStore.ShopeeShopID)
                        End If
                    End If


                End If

                'REFRESH ACCESS TOKEN
                Dim respRefreshAccessToken As RefreshAccessToken_Response
                ' Uses the refresh token loaded for this store. Whether it is stale is only
                ' discovered through the response or the exception.
                respRefreshAccessToken = myShopeeManagerV2.RefreshAccessToken(rowStore.RefreshToken)

                ' An empty or missing access token counts as a failure, and the store ID is added
                ' to the returned text.
                If String.IsNullOrEmpty(respRefreshAccessToken.access_token) = False Then
                    Dim strSQLUPD As String = "pfAcShopeeStoreRefreshToken"

                    Dim myCommand As New SqlClient.SqlCommand(strSQLUPD, myConnection)
                    Dim param As SqlClient.SqlParameterCollection = myCommand.Parameters
                    With myCommand
                        .CommandType = CommandType.StoredProcedure
                        .CommandTimeout = 600

                        param.AddWithValue("ShopeeAccessToken", respRefreshAccessToken.access_token)
                        param.AddWithValue("AccessTokenExpireIn", respRefreshAccessToken.expire_in)
                        param.AddWithValue("AccessTokenDateGenerated", Now)
                        param.AddWithValue("AccessTokenDateExpiry", Now.AddSeconds(respRefreshAccessToken.expire_in))

                        param.AddWithValue("RefreshToken", respRefreshAccessToken.refresh_token)
                        param.AddWithValue("RefreshTokenDateGenerated", Now)
                        ' The refresh token expiry is set to 30 days from now, not taken from the
                        ' response.
                        param.AddWithValue("RefreshTokenDateExpire", Now.AddDays(30))

                        param.AddWithValue("AcShopeeStoreID", currRow("AcShopeeStoreID").ToString())
                        param.AddWithValue("AcCompanyID", currRow("AcCompanyID").ToString())

                    End With
                    myCommand.ExecuteNonQuery()

                ElseIf I < myTable.Rows.Count Then
                    errMsg.AppendLine(currRow("AcShopeeStoreID").ToString())
                Else
                    Exit While
                End If

            Catch ex As ShopeeV2OPAPI_WebException
                Dim myErrPOCO As ShopeeErrorApi_POCO = ex.GetShopeeErrorApiPOCO()
                Dim myErrMessage As String = String.Format("{0} {1}", myErrPOCO._error, myErrPOCO.message)
                ' Produces "Unable to refresh Shopee Access Token.", a blank line, then the API
                ' error code and message. The store ID is not part of this text.
                errMsg.AppendLine(String.Format("Unable to refresh Shopee Access Token.{0}{0}{1}", vbNewLine, myErrMessage))

            End Try

            ' Runs once per row in every outcome, including a caught API error, so one failing
            ' store never repeats or stalls the loop.
            I += 1
        End While

        Return errMsg.ToString()

    End Function
    ''' <summary>
    ''' For each AcBoostStore row, picks an API key and secret pair by the row's IsSandBox flag and
    ''' authenticates with Boost. The returned token is saved on every row with the same key, secret
    ''' and mode. Rows whose authentication fails add their OutletID to the returned text.
    ''' </summary>
    Function DoProcess_Refresh_Boost_API_Token(ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim myConnection As SqlClient.SqlConnection
        myConnection = paramConnection

        Dim StoreLiveBoostAPIKey As String = "YOUR_BOOST_LIVE_API_KEY"
        Dim StoreLiveBoostAPISecret As String = "YOUR_BOOST_LIVE_API_SECRET"

        Dim StoreSandBoxBoostAPIKey As String = "YOUR_BOOST_SANDBOX_API_KEY"
        Dim StoreSandBoxBoostAPISecret As String = "YOUR_BOOST_SANDBOX_API_SECRET"

        Dim BoostIsSandbox As Boolean = False
        Dim BoostAPIKey As String = String.Empty
        Dim BoostAPISecret As String = String.Empty


        Dim myTable As New DataTable
        Using MyAdapter As New SqlClient.SqlDataAdapter("SELECT BoostAPIKey, BoostAPISecret, BoostAPIToken, OutletID, IsSandBox FROM AcBoostStore", myConnection)
            MyAdapter.Fill(myTable)
            Application.DoEvents()
        End Using

        Dim sbMessage As New System.Text.StringBuilder

        For Each myRow As DataRow In myTable.Rows
            If myRow("IsSandBox").ToString() = "Y" Then
                BoostIsSandbox = True
                BoostAPIKey = StoreLiveBoostAPIKey
                BoostAPISecret = StoreLiveBoostAPISecret
            Else
                BoostIsSandbox = False
                BoostAPIKey = StoreSandBoxBoostAPIKey
                BoostAPISecret = StoreSandBoxBoostAPISecret
            End If

            ' Authentication uses the pair chosen above, not the row's stored BoostAPIKey and
            ' BoostAPISecret columns. Those columns are only used to pick which rows the UPDATE
            ' touches.
            Dim myAuthenticationData As New ApiAuthenticationData
            myAuthenticationData.apiKey = BoostAPIKey.ToString()
            myAuthenticationData.apiSecret = BoostAPISecret.ToString()


            Dim myAuthenticationResult As New ApiAuthenticationResult
            Dim apiCallString As String = ""
            Dim myApiErrorResult As New ApiErrorResult
            Dim myBoostManager As New BoostAPIManager()
            Dim AuthenticationResult As Boolean = False
            AuthenticationResult = myBoostManager.DoPostAuthentication(myAuthenticationData, myAuthenticationResult, apiCallString, myApiErrorResult)
            If AuthenticationResult = True Then
                ' A successful call that returns no token neither updates the table nor reports
                ' the outlet.
                If Not myAuthenticationResult.apiToken Is Nothing Then
                    ' Rows that share the same key, secret and mode all receive this token. A
                    ' duplicate row is authenticated again on its own turn, and its token
                    ' overwrites this one.
                    Using myCmd As New SqlClient.SqlCommand("UPDATE AcBoostStore SET BoostAPIToken = @APIToken WHERE BoostAPIKey = @APIKey AND BoostAPISecret = @APISecret AND IsSandBox = @IsSandBox", myConnection)
                        myCmd.CommandType = CommandType.Text
                        myCmd.CommandTimeout = 600
                        With myCmd.Parameters
                            .AddWithValue("@APIToken", myAuthenticationResult.apiToken.ToString())
                            .AddWithValue("@APIKey", myRow("BoostAPIKey").ToString())
                            .AddWithValue("@APISecret", myRow("BoostAPISecret").ToString())
                            .AddWithValue("@IsSandBox", myRow("IsSandBox").ToString())
                        End With
                        myCmd.ExecuteNonQuery()
                    End Using
                    'Init BoostAPIManager Global Instance
                    Dim myNewBoostManager As New BoostAPIManager(myAuthenticationResult.apiToken.ToString(), BoostIsSandbox)
                End If
            Else
                ' Failed authentication is reported by OutletID only. The error in
                ' myApiErrorResult is not added to the message.
                sbMessage.AppendLine(myRow("OutletID").ToString())
            End If

        Next


        ' An empty string means every row authenticated, or the table had no rows.
        Return sbMessage.ToString()

    End Function

End Class

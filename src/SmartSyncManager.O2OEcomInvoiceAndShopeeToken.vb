' Runs two batch jobs over one open SqlConnection. The first generates customer invoices for the
' unmatched orders of each active store flagged for invoice generation. The second refreshes the
' Shopee access token of each active Shopee store. Each job loads its store rows into a DataTable,
' walks them by index, and returns the text collected in a StringBuilder. The invoice job flags
' each store with DoLockGenerateInvoice and clears the flag in a Finally block. The token job
' shares per-run caches with private helpers: settings per company, a partner-key snapshot taken
' before the loop, gateway results per company and environment, and the gateway calls already
' tried. Those helpers choose the partner ID and key before the token is refreshed and saved.
Imports System.Data.SqlClient
Imports System.Text
Imports CsvHelper
Imports CsvHelper.Configuration
Imports DevExpress.XtraEditors
Imports ValbeRo.SmartDataProcess
Imports SmartAccLibrary.SmartAcc.Security
Imports ValbeRo.SmartGrab.FoodPanda
Imports ValbeRo.SmartRestClient.SmartGrabMart
Imports ValbeRo.SmartShopee.V2
Imports ValbeRo.SmartShopee.V2.POCO
Imports System.Web
Imports DevExpress.Spreadsheet
Partial Public Class SmartSyncManager

#Region "Smart eCommerce/POS Functions"

    ''' <summary>
    ''' Nothing in this method catches exceptions. A SQL failure in any store leaves the method and
    ''' skips the remaining stores, after the Finally below has cleared that store's lock.
    ''' </summary>
    Public Function DoProcess_Generate_O2OEcom_CusInvoice(paramConnection As SqlConnection) As String

        Dim paramConn As SqlConnection
        Dim strErrors As String = String.Empty

        paramConn = paramConnection

        Dim tempCusID As String = String.Empty
        Dim tempOrderID As String = String.Empty
        Dim tempPrefix As String = String.Empty

        Dim dtRunning As New DataTable
        ' Every column is loaded because later steps read several of them from the row: the day
        ' window, the prefix settings and AcCompanyID. The row is also handed whole to
        ' SmartO2OEcomStore.
        Using sdaRun As New SqlDataAdapter("SELECT * FROM AcO2OEcomStore WHERE IsActive = 'Y' AND AcO2OEcomStoreID IS NOT NULL AND (IsGenerateCusInvoice = 'Y')", paramConn)
            sdaRun.Fill(dtRunning)
            Application.DoEvents()
        End Using

        Dim intRunningCount As Integer = 0
        Dim strErrorMessages As New StringBuilder

        ' The loop is index based, so every path through the body must increase intRunningCount
        ' before looping, including the skip for locked stores. Otherwise the same row would be
        ' processed forever.
        Do Until intRunningCount >= dtRunning.Rows.Count

            Dim drRunning As DataRow = dtRunning.Rows(intRunningCount)
            Dim ecomStore As New SmartO2OEcomStore(drRunning)

            Dim dtValidCount As New DataTable
            Using scmValid As New SqlCommand("SELECT ISNULL(COUNT(*),0) AS Result FROM AcO2OEcomOrderStatus WHERE IsSelectedForInvoice = 'Y' AND AcO2OEcomStoreID = @AcO2OEcomStoreID", paramConn)
                scmValid.Parameters.AddWithValue("@AcO2OEcomStoreID", drRunning.Item("AcO2OEcomStoreID").ToString())
                Using sdaValid As New SqlDataAdapter(scmValid)
                    sdaValid.Fill(dtValidCount)
                    Application.DoEvents()
                End Using
            End Using
            For Each drCount As DataRow In dtValidCount.Rows
                Dim intValidCount As Integer = CInt(drCount.Item("Result"))
            Next drCount

            ' The configured day count is negated so that AddDays moves back from today's
            ' midnight. For example, a setting of 7 gives -7, so a run at 15:30 starts the order
            ' window at 00:00 seven days earlier.
            Dim intGenInvDay As Integer = Convert.ToInt32(drRunning.Item("O2OEcom_InvoiceGeneratedFromDays") * -1)
            Dim dtGenInvDate As DateTime = Now
            dtGenInvDate = dtGenInvDate.Date
            Dim dtProcessDateFrom As DateTime = dtGenInvDate.AddDays(intGenInvDay)
            Dim dtProcessDateTo As DateTime = dtGenInvDate
            Dim dtLock As New DataTable
            ' A store whose row already has IsLockGenerateCusInvoice = 'Y' is skipped. The skip
            ' happens before the lock call and the Try, so a flag set by another run is not
            ' cleared by this one.
            Using scmLock As New SqlCommand("SELECT 1 AS Result FROM AcO2OEcomStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcO2OEcomStoreID = @AcO2OEcomStoreID AND AcCompanyID = @AcCompanyID", paramConn)
                scmLock.CommandType = CommandType.Text
                scmLock.CommandTimeout = 600
                scmLock.Parameters.AddWithValue("@AcO2OEcomStoreID", ecomStore.AcO2OEcomStoreID)
                scmLock.Parameters.AddWithValue("@AcCompanyID", drRunning.Item("AcCompanyID").ToString())
                scmLock.ExecuteNonQuery()
                Dim sdaLock As New SqlDataAdapter(scmLock)
                sdaLock.Fill(dtLock)
                Application.DoEvents()
            End Using
            ' The counter must be advanced here because Continue Do bypasses the increment at the
            ' end of the loop body.
            If dtLock.Rows.Count > 0 Then
                intRunningCount = intRunningCount + 1
                Continue Do
            End If

            ' The lock is set before the Try. The Finally that clears it therefore runs only after
            ' the lock call has returned; if the lock call itself throws, nothing is cleared.
            DoLockGenerateInvoice("O2OECOM", "Y", ecomStore.AcO2OEcomStoreID, drRunning.Item("AcCompanyID").ToString(), paramConn)
            Try
            ' The prefix is reset for each store so that a prefix from the previous store is not
            ' reused when this store's settings leave it unset.
            tempPrefix = String.Empty

            Dim strInvoicePrefixSetting As String
            ' "ORDER_ID" clears the prefix. Any other setting takes O2OEcom_InvoicePrefix only
            ' when it is non-empty. Otherwise the prefix stays empty for this store.
            If Not IsDBNull(drRunning.Item("O2OEcom_InvoicePrefixSetting").ToString()) AndAlso drRunning.Item("O2OEcom_InvoicePrefixSetting").ToString() <> String.Empty Then
                strInvoicePrefixSetting = drRunning.Item("O2OEcom_InvoicePrefixSetting").ToString()
                If strInvoicePrefixSetting = "ORDER_ID" Then
                    tempPrefix = String.Empty
                Else
                    If Not IsDBNull(drRunning.Item("O2OEcom_InvoicePrefix").ToString()) AndAlso drRunning.Item("O2OEcom_InvoicePrefix").ToString() <> String.Empty Then
                        tempPrefix = drRunning.Item("O2OEcom_InvoicePrefix").ToString()
                    End If
                End If
            End If

            Dim dtOrder As New DataTable
            ' The procedure receives the window start from the day setting and an end fixed at
            ' 23:59:59 today. A 7-day setting therefore covers eight calendar dates: the seven
            ' earlier days plus all of today.
            Using scmOrder As New SqlCommand("pfO2OEcomGetUnmatchedOrders", paramConn)
                scmOrder.CommandType = CommandType.StoredProcedure
                scmOrder.CommandTimeout = 600
                scmOrder.Parameters.AddWithValue("@AcCompanyID", drRunning.Item("AcCompanyID").ToString())
                scmOrder.Parameters.AddWithValue("@AcO2OEcomStoreID", ecomStore.AcO2OEcomStoreID)
                scmOrder.Parameters.AddWithValue("@OrderDateFrom", dtProcessDateFrom)
                scmOrder.Parameters.AddWithValue("@OrderDateTo", New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59))
                scmOrder.ExecuteNonQuery()
                Dim sdaOrder As New SqlDataAdapter(scmOrder)
                sdaOrder.Fill(dtOrder)
                Application.DoEvents()
            End Using
            ' Rows with an empty order ID or an empty customer ID are skipped without any message.
            ' Every other row causes one invoice-generation call, carrying that row's order and
            ' customer.
            For Each drOrder As DataRow In dtOrder.Rows
                If drOrder.Item("O2OEcom_Order_ID").ToString() <> String.Empty And drOrder.Item("CustomerID").ToString() <> String.Empty Then
                    tempCusID = drOrder.Item("CustomerID").ToString()
                    tempOrderID = drOrder.Item("O2OEcom_Order_ID").ToString()
                    Using scmGen As New SqlCommand("pfO2OEcomOrderGenerateCustomerInvoice", paramConn)
                        scmGen.CommandType = CommandType.StoredProcedure
                        scmGen.CommandTimeout = 600
                        scmGen.Parameters.AddWithValue("@OrderID", tempOrderID)
                        scmGen.Parameters.AddWithValue("@AcCompanyID", drRunning.Item("AcCompanyID").ToString())
                        scmGen.Parameters.AddWithValue("@StoreID", ecomStore.AcO2OEcomStoreID)
                        scmGen.Parameters.AddWithValue("@CustomerID", tempCusID)
                        ' The fixed document identifier and the store's prefix are passed through
                        ' as they are. The prefix is empty for the ORDER_ID setting or when no
                        ' prefix is configured. How they form the invoice number is decided inside
                        ' the procedure.
                        scmGen.Parameters.AddWithValue("@AcDocumentDID", "2060")
                        scmGen.Parameters.AddWithValue("@Prefix", tempPrefix)
                        scmGen.ExecuteNonQuery()
                    End Using
                End If
            Next drOrder

            Finally
            ' The Finally clears the lock even when reading orders or generating an invoice
            ' throws. The exception still propagates afterwards and ends the run.
            DoLockGenerateInvoice("O2OECOM", "N", ecomStore.AcO2OEcomStoreID, drRunning.Item("AcCompanyID").ToString(), paramConn)
            End Try

            ' The counter advances only after the store's lock has been cleared.
            intRunningCount = intRunningCount + 1

        Loop

        ' The returned text is whatever this method appended to the builder during the run.
        Return strErrorMessages.ToString()

    End Function

    ''' <summary>
    ''' For each active Shopee store, chooses the partner ID and key, calls RefreshAccessToken with
    ''' the store's refresh token, and saves the new tokens through pfAcShopeeStoreRefreshToken. A
    ''' Shopee API web exception is caught per store and added to the returned text. Exceptions of
    ''' any other type leave the method and skip the remaining stores.
    ''' </summary>
    Public Function DoProcess_Refresh_Shopee_Sync_Access_Token(paramConnection As SqlConnection) As String
        Dim paramConn As SqlConnection = paramConnection
        Dim dtRunning As DataTable = New DataTable()

        Using sdaRun As New SqlDataAdapter("SELECT * FROM AcShopeeStore WHERE AcShopeeStoreID IS NOT NULL AND IsActive = 'Y'", paramConn)
            sdaRun.Fill(dtRunning)
            Application.DoEvents()
        End Using

        Dim intRunningCount As Integer = 0
        Dim strErrorMessages As New StringBuilder

        ' The cache is keyed by company ID, ignoring case. Nothing results are cached too, so a
        ' failed settings read is not retried for that company in the same run. An extra entry
        ' under SSOP_ALL_COMPANIES_KEY holds the shared all-companies setting.
        Dim ssopSettings As New Dictionary(Of String, SmartSSOPSetting)(StringComparer.OrdinalIgnoreCase)
        ' The set is passed to the gateway helper as paramGatewayCalls and holds
        ' company|environment keys. HashSet.Add returns False for a key already present, which
        ' limits the gateway to one attempt per key per run.
        Dim blankPartnerKeyLogged As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ' The ID, key and expiry values are copied into arrays before any row is edited, so later
        ' in-memory updates to dtRunning do not change this snapshot. If a store ID appears twice,
        ' the later row's values win.
        Dim loadedPartnerKey As Dictionary(Of String, Object()) = New Dictionary(Of String, Object())(StringComparer.OrdinalIgnoreCase)
        For Each dr As DataRow In dtRunning.Rows
            loadedPartnerKey(dr("AcShopeeStoreID").ToString()) = New Object() {dr("ShopeePartnerID"), dr("ShopeePartnerKey"), dr("ShopeePartnerKeyDateExpire")}
        Next dr

        ' Successful gateway results are stored here under company|environment. Later stores with
        ' the same key reuse them without calling the gateway again.
        Dim gatewayKeys As Dictionary(Of String, SmartShopeePartnerKeyResult) = New Dictionary(Of String, SmartShopeePartnerKeyResult)(StringComparer.OrdinalIgnoreCase)

        Do Until intRunningCount >= dtRunning.Rows.Count

            Dim drRunning As DataRow = dtRunning.Rows(intRunningCount)
            Dim ecomStore As New SmartShopeeOPStoreV2(drRunning)

            ' This default manager is built from the row's own values. It is replaced in every
            ' branch except the expiry branch, and there only when the key service returns a
            ' usable payload.
            Dim smartShopeeManager As New SmartShopeeOPManagerV2(ecomStore.ShopeeAPIURL, ecomStore.ShopeePartnerID, ecomStore.ShopeePartnerKey, ecomStore.ShopeeShopID)

            Try
                ' Branch order: no setting returned uses the snapshot key; a gateway source goes
                ' through the gateway; otherwise the key service is called only once the row's key
                ' has expired or has no expiry date. If none of these apply, the manager built
                ' above from the row is used.
                Dim ssopSetting As SmartSSOPSetting = DoGet_Shopee_SSOPSetting(ssopSettings, drRunning.Item("AcCompanyID").ToString(), paramConn, strErrorMessages)
                If ssopSetting Is Nothing Then
                    smartShopeeManager = DoNew_Shopee_ManagerFromLoadedKey(drRunning, loadedPartnerKey)
                ElseIf ssopSetting.IsGatewaySource Then
                    smartShopeeManager = DoGet_Shopee_GatewayManager(drRunning, dtRunning, loadedPartnerKey, ssopSetting, gatewayKeys, blankPartnerKeyLogged, paramConn, strErrorMessages)
                ElseIf IsDBNull(drRunning("ShopeePartnerKeyDateExpire")) OrElse Now > drRunning("ShopeePartnerKeyDateExpire") Then
                    'Continue to Refresh Partner Key (Signing Key)
                    Dim boolIsSandbox As Boolean = False
                    Dim smartShopeeOPHelper As New SmartShopeeOPHelperV2

                    ' The environment is decided only by whether the store ID contains the sandbox
                    ' marker substring.
                    If drRunning("AcShopeeStoreID").ToString().Contains("***SANDBOX***") Then
                        boolIsSandbox = True
                    End If

                    Dim responseGetPartnerKey As New Authorization_GetPartnerKey_Response()
                    ' When the response has a payload, the partner ID and key are decrypted with
                    ' SmartAccSecurity, using the library's key and IV constants. Only the
                    ' decrypted values are written to the database and to the rows.
                    responseGetPartnerKey = smartShopeeOPHelper.GetShopeeLivePartnerKey(boolIsSandbox, paramConn)

                    If Not responseGetPartnerKey.payload Is Nothing AndAlso Not responseGetPartnerKey.payload.shopeePartnerKey.ToString() Is String.Empty Then
                        Dim encryptyKeys As PartnerKeyPayload = responseGetPartnerKey.payload


                        Dim smartSecurity As SmartAccSecurity = New SmartAccSecurity(SmartAccLibrary.SmartAccSecureKey.SmartTripleDesKey, SmartAccLibrary.SmartAccSecureKey.SmartTripleDesIV)
                        Dim tempShopeePartnerID, tempShopeePartnerkey As String
                        tempShopeePartnerID = String.Empty
                        tempShopeePartnerkey = String.Empty

                        tempShopeePartnerID = smartSecurity.Decrypt(encryptyKeys.shopeePartnerID)
                        tempShopeePartnerkey = smartSecurity.Decrypt(encryptyKeys.shopeePartnerKey)

                        ' The expiry is parsed from its string form with Convert.ToDateTime, which
                        ' uses the current culture.
                        Dim dtExpireTime As DateTime = Convert.ToDateTime(encryptyKeys.shopeePartnerKeyExpireTime.ToString())
                        Dim metaInfo As String = "Verified Key"

                        ' This calls the same update procedure as DoSave_Shopee_GatewayPartnerKey,
                        ' but through a generated script text instead of a stored-procedure
                        ' command.
                        Dim cmdTextPartnerkey As New SymeTra("EXEC dbo.pfAcShopeeStoreUpdatePartnerKey @ShopeePartnerID#s, @ShopeePartnerKey#s, @ShopeePartnerKeyDateExpire#t, @IsSandbox#s, @UserID#s, @AcCompanyID#s")


                        cmdTextPartnerkey.SetParameter("ShopeePartnerID", tempShopeePartnerID, True)
                        cmdTextPartnerkey.SetParameter("ShopeePartnerKey", tempShopeePartnerkey, True)
                        cmdTextPartnerkey.SetParameter("ShopeePartnerKeyDateExpire", dtExpireTime)
                        If (boolIsSandbox = True) Then
                            cmdTextPartnerkey.SetParameter("IsSandbox", "Y", True)
                        Else
                            cmdTextPartnerkey.SetParameter("IsSandbox", "N", True)
                        End If
                        cmdTextPartnerkey.SetParameter("AcCompanyID", drRunning.Item("AcCompanyID").ToString(), True)
                        cmdTextPartnerkey.SetParameter("UserID", "SMART", True)

                        Dim sqlAction = New SqlCommand(cmdTextPartnerkey.GenerateScript(False), paramConnection)
                        sqlAction.CommandType = CommandType.Text
                        sqlAction.CommandTimeout = 600
                        sqlAction.ExecuteNonQuery()
                        ' The new key is copied into every row of the same environment, whatever
                        ' its company. The rows' expiry then lies in the future, so later stores
                        ' skip this branch. For example, if non-sandbox stores A and B and sandbox
                        ' store C are loaded and A's key has expired, A and B get the new key.
                        ' When B is reached, no second call is made, and C is left as it was.
                        For Each dr As DataRow In dtRunning.Rows
                            Dim storeID As String = dr("AcShopeeStoreID").ToString()
                            dr.BeginEdit()
                            If boolIsSandbox AndAlso storeID.Contains("***SANDBOX***") Then
                                dr("ShopeePartnerID") = tempShopeePartnerID
                                dr("ShopeePartnerKey") = tempShopeePartnerkey
                                dr("ShopeePartnerKeyDateExpire") = dtExpireTime
                            ElseIf Not boolIsSandbox AndAlso Not storeID.Contains("***SANDBOX***") Then
                                dr("ShopeePartnerID") = tempShopeePartnerID
                                dr("ShopeePartnerKey") = tempShopeePartnerkey
                                dr("ShopeePartnerKeyDateExpire") = dtExpireTime
                            End If
                            dr.EndEdit()
                        Next
                        ' AcceptChanges only marks the edited rows as unchanged in memory. The
                        ' database was already updated by the script above, and the table is not
                        ' written back through an adapter.
                        dtRunning.AcceptChanges()

                        ' The store object is rebuilt from the updated row, so the refresh below
                        ' uses current values. The manager takes the decrypted ID and key
                        ' directly.
                        ecomStore = New SmartShopeeOPStoreV2(drRunning)
                        smartShopeeManager = New SmartShopeeOPManagerV2(ecomStore.ShopeeAPIURL, tempShopeePartnerID, tempShopeePartnerkey, ecomStore.ShopeeShopID)
                        cmdTextPartnerkey = Nothing
                        encryptyKeys = Nothing
                    End If
                End If

                ' The refresh token comes from ecomStore. In the branches that call the helpers,
                ' that is still the object built from the row at the top of the loop body.
                Dim responseRefreshAccessToken As RefreshAccessToken_Response = smartShopeeManager.RefreshAccessToken(ecomStore.RefreshToken)

                ' The access-token expiry is Now plus expire_in seconds; for example, 14400 gives
                ' four hours from now. The refresh-token expiry is always set to 30 days from now
                ' rather than taken from the response.
                If Not String.IsNullOrEmpty(responseRefreshAccessToken.access_token) Then
                    Dim cmdText As SqlCommand = New SqlCommand("pfAcShopeeStoreRefreshToken", paramConn)
                    cmdText.CommandType = CommandType.StoredProcedure
                    cmdText.CommandTimeout = 600
                    cmdText.Parameters.AddWithValue("ShopeeAccessToken", responseRefreshAccessToken.access_token)
                    cmdText.Parameters.AddWithValue("AccessTokenExpireIn", responseRefreshAccessToken.expire_in)
                    cmdText.Parameters.AddWithValue("AccessTokenDateGenerated", Now)
                    cmdText.Parameters.AddWithValue("AccessTokenDateExpiry", Now.AddSeconds(responseRefreshAccessToken.expire_in))
                    cmdText.Parameters.AddWithValue("RefreshToken", responseRefreshAccessToken.refresh_token)
                    cmdText.Parameters.AddWithValue("RefreshTokenDateGenerated", Now)
                    cmdText.Parameters.AddWithValue("RefreshTokenDateExpire", Now.AddDays(30))
                    cmdText.Parameters.AddWithValue("AcShopeeStoreID", drRunning.Item("AcShopeeStoreID").ToString())
                    cmdText.Parameters.AddWithValue("AcCompanyID", drRunning.Item("AcCompanyID").ToString())
                    cmdText.ExecuteNonQuery()
                ElseIf intRunningCount < dtRunning.Rows.Count Then
                    ' When the response has no access token, only the store ID is added to the
                    ' returned text, and the loop moves on to the next store.
                    strErrorMessages.AppendLine(drRunning.Item("AcShopeeStoreID").ToString())
                Else
                    Exit Do
                End If
            Catch wex As ShopeeV2OPAPI_WebException
                ' The Shopee error code and message are combined into one line under a fixed
                ' heading, and the loop continues with the next store.
                Dim shopeeAPIError As ShopeeErrorApi_POCO = wex.GetShopeeErrorApiPOCO()
                Dim shopeeErrorMessage As String = String.Format("{0} {1}", shopeeAPIError._error, shopeeAPIError.message)
                strErrorMessages.AppendLine(String.Format("Unable to refresh Shopee Access Token.{0}{0}{1}", vbCrLf, shopeeErrorMessage))
            End Try

            intRunningCount = intRunningCount + 1

        Loop

        Return strErrorMessages.ToString()
    End Function

    ''' <summary>
    ''' Returns the company's cached setting, or reads it once through SelectSql and FromTable. When
    ''' the row read applies to all companies, one shared object stored under SSOP_ALL_COMPANIES_KEY
    ''' is returned to every such company. A rate-limit wait set through one company is therefore
    ''' seen by all of them. If the read fails, Nothing is cached with a message, and the caller
    ''' then uses the snapshot key.
    ''' </summary>
    Private Function DoGet_Shopee_SSOPSetting(paramSettings As Dictionary(Of String, SmartSSOPSetting), paramAcCompanyID As String, paramConnection As SqlConnection, paramErrors As StringBuilder) As SmartSSOPSetting
        Dim ssopSetting As SmartSSOPSetting = Nothing
        If paramSettings.TryGetValue(paramAcCompanyID, ssopSetting) Then Return ssopSetting
        Try
            Dim dtSettings As New DataTable
            Using cmdSetting As New SqlCommand(SmartSSOPSetting.SelectSql("@AcCompanyID"), paramConnection)
                cmdSetting.CommandTimeout = 600
                cmdSetting.Parameters.AddWithValue("@AcCompanyID", paramAcCompanyID)
                Using sdaSetting As New SqlDataAdapter(cmdSetting)
                    sdaSetting.Fill(dtSettings)
                End Using
            End Using
            ssopSetting = SmartSSOPSetting.FromTable(paramAcCompanyID, dtSettings)
            If ssopSetting.IsAllCompaniesRow Then
                Dim allCompaniesSetting As SmartSSOPSetting = Nothing
                If paramSettings.TryGetValue(SSOP_ALL_COMPANIES_KEY, allCompaniesSetting) Then
                    ' The shared object keeps the larger wait. For example, if it holds 0 seconds
                    ' and this company's read returns 30, the shared object now holds 30 and is
                    ' returned in place of the new read.
                    If ssopSetting.RetryWaitSeconds > allCompaniesSetting.RetryWaitSeconds Then allCompaniesSetting.RetryWaitSeconds = ssopSetting.RetryWaitSeconds
                    ssopSetting = allCompaniesSetting
                Else
                    paramSettings(SSOP_ALL_COMPANIES_KEY) = ssopSetting
                End If
            End If
        Catch ex As Exception
            ssopSetting = Nothing
            paramErrors.AppendLine(String.Format("[{0}] Smart partner key: cannot read the Smart SSO Gateway setup (AcSSOP) ({1}). The cached partner key is kept.", paramAcCompanyID, ex.Message))
        End Try
        ' The result is cached even when it is Nothing, so each company is read at most once per
        ' run.
        paramSettings(paramAcCompanyID) = ssopSetting
        Return ssopSetting
    End Function

    ''' <summary>
    ''' Returns a manager for the store. It reuses a gateway key already fetched for this company
    ''' and environment, calls the gateway at most once per key when the snapshot key is blank or
    ''' expired, and otherwise falls back to the snapshot values. The fallback may be empty strings,
    ''' which gives partner ID 0.
    ''' </summary>
    Private Function DoGet_Shopee_GatewayManager(paramStoreRow As DataRow, paramStores As DataTable, paramLoadedKeys As Dictionary(Of String, Object()), paramSetting As SmartSSOPSetting, paramGatewayKeys As Dictionary(Of String, SmartShopeePartnerKeyResult), paramGatewayCalls As HashSet(Of String), paramConnection As SqlConnection, paramErrors As StringBuilder) As SmartShopeeOPManagerV2
        Dim acCompanyID As String = paramStoreRow.Item("AcCompanyID").ToString()
        Dim boolIsSandbox As Boolean = paramStoreRow.Item("AcShopeeStoreID").ToString().Contains("***SANDBOX***")
        Dim strEnvironment As String = SmartShopeePartnerKeyGateway.EnvironmentName(boolIsSandbox)
        Dim cacheKey As String = acCompanyID & "|" & strEnvironment
        Dim resource As SmartShopeePartnerKeyResult = Nothing
        If paramGatewayKeys.TryGetValue(cacheKey, resource) Then Return DoNew_Shopee_Manager(paramStoreRow, resource.PartnerID, resource.PartnerKey)
        Dim loadedKey As Object() = Nothing
        paramLoadedKeys.TryGetValue(paramStoreRow("AcShopeeStoreID").ToString(), loadedKey)
        Dim cachedPartnerID As String = String.Empty
        Dim cachedPartnerKey As String = String.Empty
        ' A store with no snapshot entry counts as blank, just like one with an empty ID or key, a
        ' null expiry or a past expiry.
        Dim cachedKeyBlank As Boolean = True
        If loadedKey IsNot Nothing Then
            cachedPartnerID = Convert.ToString(loadedKey(0)).Trim()
            cachedPartnerKey = Convert.ToString(loadedKey(1)).Trim()
            cachedKeyBlank = cachedPartnerID = String.Empty OrElse cachedPartnerKey = String.Empty OrElse IsDBNull(loadedKey(2)) OrElse Now > Convert.ToDateTime(loadedKey(2))
        End If
        ' A cache key already in the set makes Add return False. A failed or rate-limited attempt
        ' is therefore not repeated for later stores of the same company and environment; those
        ' stores use their snapshot key.
        If cachedKeyBlank AndAlso paramGatewayCalls.Add(cacheKey) Then
            If paramSetting.RetryWaitSeconds > 0 Then
                DoAddLog(String.Format("Smart partner key gateway: company {0}, environment={1}, rate limited, next call in {2} s", acCompanyID, strEnvironment, paramSetting.RetryWaitSeconds))
                paramErrors.AppendLine(String.Format("[{0}] Smart partner key: skipped in this run, the gateway is rate limiting the token in use for another {2} s (environment={1}). The cached partner key is kept; the gateway is asked again at the next refresh.", acCompanyID, strEnvironment, paramSetting.RetryWaitSeconds))
            Else
                ' The gateway is called with the setting's base URL and token. The result is
                ' logged, and then recorded through DoRecord_Shopee_SSOPResult whether it
                ' succeeded or not.
                Dim fetched As SmartShopeePartnerKeyResult = SmartShopeePartnerKeyGateway.Fetch(paramSetting.SSOPBaseURL, paramSetting.GetToken(), boolIsSandbox)
                DoAddLog(String.Format("{0} [company {1}]", fetched.LogLine(), acCompanyID))
                DoRecord_Shopee_SSOPResult(acCompanyID, fetched, paramConnection, paramErrors)
                ' The wait is written to the setting object. When that object is the shared
                ' all-companies entry, later companies in this run also take the rate-limited
                ' path.
                If fetched.Outcome = SmartShopeePartnerKeyOutcome.RateLimited Then paramSetting.RetryWaitSeconds = fetched.RetryAfterSeconds
                If Not fetched.IsSuccess Then
                    paramErrors.AppendLine(String.Format("[{0}] {1}", acCompanyID, fetched.UserMessage()))
                Else
                    ' The result is cached before saving. Later stores therefore reuse the fetched
                    ' key even when the save below fails.
                    paramGatewayKeys(cacheKey) = fetched
                    If DoSave_Shopee_GatewayPartnerKey(acCompanyID, boolIsSandbox, fetched, paramConnection, paramErrors) Then
                        ' Only rows of the same company and the same environment are updated, and
                        ' only after the save succeeded. The snapshot dictionary is not changed.
                        For Each drStore As DataRow In paramStores.Rows
                            If String.Equals(drStore("AcCompanyID").ToString(), acCompanyID, StringComparison.OrdinalIgnoreCase) AndAlso drStore("AcShopeeStoreID").ToString().Contains("***SANDBOX***") = boolIsSandbox Then
                                drStore("ShopeePartnerID") = fetched.PartnerID
                                drStore("ShopeePartnerKey") = fetched.PartnerKey
                                drStore("ShopeePartnerKeyDateExpire") = fetched.ExpireTime
                            End If
                        Next drStore
                        paramStores.AcceptChanges()
                    End If
                    Return DoNew_Shopee_Manager(paramStoreRow, fetched.PartnerID, fetched.PartnerKey)
                End If
            End If
        End If
        ' This is reached when the snapshot key is still valid, when the gateway was already tried
        ' for this key, when the setting is rate limited, or when the fetch failed.
        Return DoNew_Shopee_Manager(paramStoreRow, cachedPartnerID, cachedPartnerKey)
    End Function

    ''' <summary>
    ''' Returns False instead of throwing, so a failed save still lets the caller use the fetched
    ''' key. The message records only the exception's type name.
    ''' </summary>
    Private Function DoSave_Shopee_GatewayPartnerKey(paramAcCompanyID As String, paramIsSandbox As Boolean, paramResult As SmartShopeePartnerKeyResult, paramConnection As SqlConnection, paramErrors As StringBuilder) As Boolean
        Try
            Using cmdKey As New SqlCommand("pfAcShopeeStoreUpdatePartnerKey", paramConnection)
                cmdKey.CommandType = CommandType.StoredProcedure
                cmdKey.CommandTimeout = 600
                cmdKey.Parameters.AddWithValue("@ShopeePartnerID", paramResult.PartnerID)
                cmdKey.Parameters.AddWithValue("@ShopeePartnerKey", paramResult.PartnerKey)
                cmdKey.Parameters.AddWithValue("@ShopeePartnerKeyDateExpire", paramResult.ExpireTime)
                cmdKey.Parameters.AddWithValue("@IsSandbox", If(paramIsSandbox, "Y", "N"))
                cmdKey.Parameters.AddWithValue("@UserID", "SMART")
                cmdKey.Parameters.AddWithValue("@AcCompanyID", paramAcCompanyID)
                cmdKey.ExecuteNonQuery()
            End Using
            Return True
        Catch ex As Exception
            paramErrors.AppendLine(String.Format("[{0}] Smart partner key: retrieved from the gateway and used for this access-token refresh, but not saved ({1}). Other Shopee tasks keep the cached key; the next refresh asks the gateway again.", paramAcCompanyID, ex.GetType().Name))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The partner ID string is parsed into a Long. Input that is empty or not numeric leaves it at
    ''' 0; for example, "123456" gives 123456 and "" gives 0.
    ''' </summary>
    Private Function DoNew_Shopee_Manager(paramStoreRow As DataRow, paramPartnerID As String, paramPartnerKey As String) As SmartShopeeOPManagerV2
        Dim ecomStore As New SmartShopeeOPStoreV2(paramStoreRow)
        Dim longPartnerID As Long = 0
        Long.TryParse(paramPartnerID, longPartnerID)
        Return New SmartShopeeOPManagerV2(ecomStore.ShopeeAPIURL, longPartnerID, paramPartnerKey, ecomStore.ShopeeShopID)
    End Function

    ''' <summary>
    ''' Uses the snapshot ID and key, trimmed, when the store ID is found. Otherwise it uses the
    ''' values the store object reads from the row.
    ''' </summary>
    Private Function DoNew_Shopee_ManagerFromLoadedKey(paramStoreRow As DataRow, paramLoadedKeys As Dictionary(Of String, Object())) As SmartShopeeOPManagerV2
        Dim loadedKey As Object() = Nothing
        If paramLoadedKeys.TryGetValue(paramStoreRow("AcShopeeStoreID").ToString(), loadedKey) Then
            Return DoNew_Shopee_Manager(paramStoreRow, Convert.ToString(loadedKey(0)).Trim(), Convert.ToString(loadedKey(1)).Trim())
        End If
        Dim ecomStore As New SmartShopeeOPStoreV2(paramStoreRow)
        Return New SmartShopeeOPManagerV2(ecomStore.ShopeeAPIURL, ecomStore.ShopeePartnerID, ecomStore.ShopeePartnerKey, ecomStore.ShopeeShopID)
    End Function

#End Region

#Region "Smart Grab Food Functions"

#End Region

End Class

' Runs the scheduled export and sync jobs of SmartSyncManager against the database described by
' FAcDBConnection, which the constructor fills from a task row. Each export job opens its own
' connection and asks a stored procedure for the active project tasks of one task code. It then
' hands every returned row to a fresh task manager, together with the shared progress controls and
' SyncErrorLog. The Quavilor OMS jobs instead take a connection from the caller and first renew
' the stored OMS token through GetOMSServiceWithValidToken when it is due, then call the OMS
' service. The job methods collect errors in SyncErrorLog instead of throwing them, and progress
' text goes through DoAddLog to mmProcessLog when one is attached.
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports System.Configuration
Imports BoostApiSDK
Imports ValbeRo.BoostAPITaskManager
Imports ValbeRo.QuavilorOMSAPI
Imports ValbeRo.QuavilorOMSAPI.POCO
Imports ValbeRo.QuavilorOMS
Imports ValbeRo.QuavilorOMS.QuavilorStockHelper

Partial Public Class SmartSyncManager

    'Connection Info
#Region ""

    ''' <summary>
    ''' Exports finance account data for every company row the stored procedure returns for the
    ''' MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB task code. Returns True only when the query and every
    ''' row's export finish. Any exception is logged to SyncErrorLog and becomes False, so callers
    ''' must check the result rather than catch.
    ''' </summary>
    Public Function DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB() As Boolean
        Dim IsSuccess As Boolean = False
        Dim SQL As String
        Dim dt As New DataTable
        ' A new connection built from FAcDBConnection, so the constructor must have set a valid
        ' DBConnectionString. In this method it serves only the task query; each task manager
        ' receives FAcDBConnection itself.
        Dim oDBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            oDBConnection.Open()
            SQL = "pfGetMyWavePowerBIProjectTaskAsForActiveAutoTask"

            Using MyCommand As New SqlDataAdapter(SQL, oDBConnection)
                MyCommand.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                ' 600 seconds lets a slow task query run up to ten minutes before SqlClient times
                ' out.
                MyCommand.SelectCommand.CommandTimeout = 600
                ' The enum member's name text, not its numeric value, is what the stored procedure
                ' receives as the task code.
                MyCommand.SelectCommand.Parameters.AddWithValue("AcMyWavePowerBITaskMID", MyWavePowerBITaskBase.IntegrationTaskEnum.MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB.ToString())
                MyCommand.Fill(dt)
            End Using

            '====== OPEN MODULE CONTROL FOR ALL COMPANY ==============
            For Each dr As DataRow In dt.Rows
                Dim AcMyWavePowerBIProjectMID As String = dr("AcMyWavePowerBIProjectMID").ToString
                Dim AcMyWavePowerBITaskMID As String = dr("AcMyWavePowerBITaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                ' Convert.ToDateTime throws on a DBNull EffectiveDate. This line sits outside the
                ' inner Try, so such a row skips the per-row message and goes straight to the
                ' outer catch.
                Dim EffectiveDate As Date = Convert.ToDateTime(dr("EffectiveDate"))
                Dim AcMyWavePowerBIStoreID As String = dr("AcMyWavePowerBIStoreID").ToString
                ' Column values go through ToString, so a DBNull credential or URL part becomes an
                ' empty string rather than an error.
                Dim _ClientID As String = dr("ClientID").ToString
                Dim _ClientPassword As String = dr("ClientPassword").ToString
                Dim _HostName As String = dr("HostName").ToString
                Dim _CompanyUUID As String = dr("CompanyUUID").ToString
                Dim _BaseUrl As String = dr("BaseUrl").ToString
                Dim _MyWaveFinanceEndPoint As String = dr("MyWaveFinanceEndPoint").ToString
                Dim _ServiceUrl As String = dr("ServiceUrl").ToString

                Dim lzdApi As New MyWavePowerBI_API_Credentials
                lzdApi.Username = _ClientID
                ' The stored password text is assigned exactly as it comes from the row, with no
                ' transformation here.
                lzdApi.Password_Encrypted = _ClientPassword
                lzdApi.Host = _HostName
                lzdApi.CompanyUUID = _CompanyUUID
                ' Only ServiceUrl gets a slash in front, so BaseUrl must carry its own trailing
                ' separator. BaseUrl "a/", MyWaveFinanceEndPoint "b" and ServiceUrl "c" give
                ' "a/b/c", while BaseUrl "a" gives "ab/c".
                lzdApi.APIEndPoint = String.Format("{0}{1}/{2}", _BaseUrl, _MyWaveFinanceEndPoint, _ServiceUrl)

                Try
                    ' A new task manager per row keeps one company's project, store and
                    ' credentials out of the next row. It still shares FAcDBConnection, the
                    ' progress controls and both logs with this manager.
                    Dim oLazadaTaskManager As New MyWavePowerBITaskManager(FAcDBConnection)
                    oLazadaTaskManager.AcCompanyID = AcCompanyID
                    oLazadaTaskManager.AcMyWavePowerBIProjectMID = AcMyWavePowerBIProjectMID
                    oLazadaTaskManager.AcMyWavePowerBIStoreID = AcMyWavePowerBIStoreID
                    oLazadaTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oLazadaTaskManager.lblProgress = lblProgress
                    oLazadaTaskManager.pbarMaster = pbarMaster
                    oLazadaTaskManager.mmProcessLog = mmProcessLog
                    oLazadaTaskManager.SyncErrorLog = SyncErrorLog
                    oLazadaTaskManager.SyncBy = "PROCESS MANAGER"

                    oLazadaTaskManager.MyMyWavePowerBI_API_Credentials = lzdApi

                    oLazadaTaskManager.DoTask_MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB()
                    ' Copying SyncErrorLog back keeps this manager's log reference current even if
                    ' the task manager replaced its own during the task.
                    SyncErrorLog = oLazadaTaskManager.SyncErrorLog

                    oLazadaTaskManager = Nothing
                Catch ex As Exception
                    Dim errmsg As String = "Failed to export to MyWave PowerBI"
                    ' This rethrow ends the For Each, so rows after the first failing company are
                    ' never exported. The outer catch then logs the per-row error text, with the
                    ' caught exception's message, and turns it into a False return.
                    Throw New Exception(errmsg & ": " & ex.Message, ex)
                End Try
            Next


            ' Reached only after every row has run; a query that returns no rows also counts as
            ' success.
            IsSuccess = True
        Catch ex As Exception
            ' Every failure lands here, including a failed Open, a stored procedure error or a
            ' rethrow from one row. Each is logged and none of them propagates; the caller sees
            ' False.
            SyncErrorLog.AppendLine(ex.Message)
            IsSuccess = False
        Finally
            ' Close runs even when Open failed, and SqlConnection.Close on a connection that never
            ' opened does not throw.
            oDBConnection.Close()
        End Try

        Return IsSuccess
    End Function


#End Region
    ''' <summary>
    ''' Builds the manager from one task row by copying its connection and copy-rule columns into a
    ''' new AcDBConnection, which every job in this class later reads. Each named column must exist
    ''' in the row's table, or the indexer throws. Values are read through ToString, so DBNull
    ''' arrives as an empty string and flags arrive as text.
    ''' </summary>
    Public Sub New(ByVal paramTaskRow As DataRow)
        FAcDBConnection = New AcDBConnection
        With FAcDBConnection
            .AcDBConnectionID = paramTaskRow("AcDBConnectionID").ToString
            .AcClientSocketSubCompID = paramTaskRow("AcClientSocketSubCompID").ToString
            .BranchAcCompanyID = paramTaskRow("BranchAcCompanyID").ToString
            .DBConnectionString = paramTaskRow("DBConnectionString").ToString
            .ParentDBConnectionString = paramTaskRow("ParentDBConnectionString").ToString

            .CopyIfNewStockCost = paramTaskRow("CopyIfNewStockCost").ToString
            .CopyIfNewStockReferenceCost = paramTaskRow("CopyIfNewStockReferenceCost").ToString
            .CopyIfNewStockCostingMethod = paramTaskRow("CopyIfNewStockCostingMethod").ToString
            .CopyIfNewStockPrice1 = paramTaskRow("CopyIfNewStockPrice1").ToString
            .CopyIfNewStockPrice2 = paramTaskRow("CopyIfNewStockPrice2").ToString
            .CopyIfNewStockPrice3 = paramTaskRow("CopyIfNewStockPrice3").ToString
            .CopyIfNewStockPrice4 = paramTaskRow("CopyIfNewStockPrice4").ToString
            .CopyIfNewStockPrice5 = paramTaskRow("CopyIfNewStockPrice5").ToString

            .CopyIfChangeStockCost = paramTaskRow("CopyIfChangeStockCost").ToString
            .CopyIfChangeStockReferenceCost = paramTaskRow("CopyIfChangeStockReferenceCost").ToString
            .CopyIfChangeStockCostingMethod = paramTaskRow("CopyIfChangeStockCostingMethod").ToString
            .CopyIfChangeStockPrice1 = paramTaskRow("CopyIfChangeStockPrice1").ToString
            .CopyIfChangeStockPrice2 = paramTaskRow("CopyIfChangeStockPrice2").ToString
            .CopyIfChangeStockPrice3 = paramTaskRow("CopyIfChangeStockPrice3").ToString
            .CopyIfChangeStockPrice4 = paramTaskRow("CopyIfChangeStockPrice4").ToString
            .CopyIfChangeStockPrice5 = paramTaskRow("CopyIfChangeStockPrice5").ToString
            .CopyIfChangeStockIsActive = paramTaskRow("CopyIfChangeStockIsActive").ToString
            .CopyIfChangeStockAlertLevel = paramTaskRow("CopyIfChangeStockAlertLevel").ToString
            .CopyIfChangeStockReorderLevel = paramTaskRow("CopyIfChangeStockReorderLevel").ToString

            .CopyIfChangeGLDistribution = paramTaskRow("CopyIfChangeGLDistribution").ToString
            .CopyIfChangeStockCommissionSetting = paramTaskRow("CopyIfChangeStockCommissionSetting").ToString
            .CopyIfChangeStockExtraRemark = paramTaskRow("CopyIfChangeStockExtraRemark").ToString
            .CopyIfChangeStockISBN = paramTaskRow("CopyIfChangeStockISBN").ToString
            .CopyIfChangeStockNotes = paramTaskRow("CopyIfChangeStockNotes").ToString
            .CopyIfChangeStockBrand = paramTaskRow("CopyIfChangeStockBrand").ToString
            .CopyIfChangeStockGroup = paramTaskRow("CopyIfChangeStockGroup").ToString
            .CopyIfChangeStockCategory = paramTaskRow("CopyIfChangeStockCategory").ToString
            .CopyIfChangeStockColor = paramTaskRow("CopyIfChangeStockColor").ToString
            .CopyIfChangeStockSize = paramTaskRow("CopyIfChangeStockSize").ToString
            .CopyIfChangeStockUDGroup1 = paramTaskRow("CopyIfChangeStockUDGroup1").ToString
            .CopyIfChangeStockUDGroup2 = paramTaskRow("CopyIfChangeStockUDGroup2").ToString
            .CopyIfChangeStockUDGroup3 = paramTaskRow("CopyIfChangeStockUDGroup3").ToString

            .IsEnableCustomizeCustomerSelectScript = paramTaskRow("IsEnableCustomizeCustomerSelectScript").ToString
            .CustomizeCustomerSelectScript = paramTaskRow("CustomizeCustomerSelectScript").ToString
            .IsEnableCustomizeCustomerInsertScript = paramTaskRow("IsEnableCustomizeCustomerInsertScript").ToString
            .CustomizeCustomerInsertScript = paramTaskRow("CustomizeCustomerInsertScript").ToString
        End With


    End Sub

    ''' <summary>
    ''' Sets or clears IsLockGenerateCusInvoice on one store row, choosing the store table by an
    ''' upper-cased comparison of paramMarketplace: "shopee" and "SHOPEE" both select AcShopeeStore.
    ''' A marketplace matching no branch changes nothing. A store or company ID with no matching row
    ''' updates zero rows without error. The caller owns myConnection and must pass it open, and a
    ''' Nothing paramMarketplace throws on ToUpper.
    ''' </summary>
    Private Sub DoLockGenerateInvoice(ByVal paramMarketplace As String, ByVal paramLock As String, ByVal paramStoreID As String, ByVal paramCompanyID As String, ByVal myConnection As SqlConnection)

        If paramMarketplace.ToUpper = "LAZADA" Then
            Dim sqlCmd As New SqlCommand("UPDATE AcLazadaStore SET IsLockGenerateCusInvoice = @IsLockGenerateCusInvoice WHERE AcLazadaStoreID = @AcLazadaStoreID AND AcCompanyID = @AcCompanyID", myConnection)
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandTimeout = 600
            With sqlCmd.Parameters
                ' paramLock is sent as text through AddWithValue, so SQL Server must be able to
                ' convert it to the column's type or the update fails.
                .AddWithValue("@IsLockGenerateCusInvoice", paramLock)
                .AddWithValue("@AcLazadaStoreID", paramStoreID)
                .AddWithValue("@AcCompanyID", paramCompanyID)
            End With
            sqlCmd.ExecuteNonQuery()
        ElseIf paramMarketplace.ToUpper = "SHOPEE" Then
            Dim sqlCmd As New SqlCommand("UPDATE AcShopeeStore SET IsLockGenerateCusInvoice = @IsLockGenerateCusInvoice WHERE AcShopeeStoreID = @AcShopeeStoreID AND AcCompanyID = @AcCompanyID", myConnection)
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandTimeout = 600
            With sqlCmd.Parameters
                .AddWithValue("@IsLockGenerateCusInvoice", paramLock)
                .AddWithValue("@AcShopeeStoreID", paramStoreID)
                .AddWithValue("@AcCompanyID", paramCompanyID)
            End With
            sqlCmd.ExecuteNonQuery()
        ElseIf paramMarketplace.ToUpper = "CALTEVAN" Then
            Dim sqlCmd As New SqlCommand("UPDATE AcCalteVanStore SET IsLockGenerateCusInvoice = @IsLockGenerateCusInvoice WHERE AcCalteVanStoreID = @AcCalteVanStoreID AND AcCompanyID = @AcCompanyID", myConnection)
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandTimeout = 600
            With sqlCmd.Parameters
                .AddWithValue("@IsLockGenerateCusInvoice", paramLock)
                .AddWithValue("@AcCalteVanStoreID", paramStoreID)
                .AddWithValue("@AcCompanyID", paramCompanyID)
            End With
            sqlCmd.ExecuteNonQuery()
        ElseIf paramMarketplace.ToUpper = "O2OECOM" Then
            Dim sqlCmd As New SqlCommand("UPDATE AcO2OEcomStore SET IsLockGenerateCusInvoice = @IsLockGenerateCusInvoice WHERE AcO2OEcomStoreID = @AcO2OEcomStoreID AND AcCompanyID = @AcCompanyID", myConnection)
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandTimeout = 600
            With sqlCmd.Parameters
                .AddWithValue("@IsLockGenerateCusInvoice", paramLock)
                .AddWithValue("@AcO2OEcomStoreID", paramStoreID)
                .AddWithValue("@AcCompanyID", paramCompanyID)
            End With
            sqlCmd.ExecuteNonQuery()
        ElseIf paramMarketplace.ToUpper = "TIKTOK" Then
            Dim sqlCmd As New SqlCommand("UPDATE AcTikTokStore SET IsLockGenerateCusInvoice = @IsLockGenerateCusInvoice WHERE AcTikTokStoreID = @AcTikTokStoreID AND AcCompanyID = @AcCompanyID", myConnection)
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandTimeout = 600
            With sqlCmd.Parameters
                .AddWithValue("@IsLockGenerateCusInvoice", paramLock)
                .AddWithValue("@AcTikTokStoreID", paramStoreID)
                .AddWithValue("@AcCompanyID", paramCompanyID)
            End With
            sqlCmd.ExecuteNonQuery()
        ElseIf paramMarketplace.ToUpper = ShopifyChannelID Then
            Dim sqlCmd As New SqlCommand("UPDATE AcShopifyStore SET IsLockGenerateCusInvoice = @IsLockGenerateCusInvoice WHERE AcShopifyStoreID = @AcShopifyStoreID AND AcCompanyID = @AcCompanyID", myConnection)
            sqlCmd.CommandType = CommandType.Text
            sqlCmd.CommandTimeout = 600
            With sqlCmd.Parameters
                .AddWithValue("@IsLockGenerateCusInvoice", paramLock)
                .AddWithValue("@AcShopifyStoreID", paramStoreID)
                .AddWithValue("@AcCompanyID", paramCompanyID)
            End With
            sqlCmd.ExecuteNonQuery()
        End If

    End Sub

    ''' <summary>
    ''' Sends the current stock quantities to Quavilor OMS, renewing the token first when it is due.
    ''' Exceptions never leave this method; they are all appended to SyncErrorLog.
    ''' </summary>
    Public Sub DoProcess_QUAVILOR_OMS_SH_SEND_QUANTITY(ByVal myConnection As SqlConnection)

        With myConnection

            Try
                ' The container from GetInstance is read after the calls below for the message_id
                ' and request details it holds.
                Dim quavilorContainer = QuavilorOMS_WebRequestInfo_Container.GetInstance()

                ' Renews the stored token first when it is due. If renewal returns nothing, the
                ' thrown Exception lands in the general catch below and no quantities are sent.
                Dim omsService As SmartQuavilorOMSService = GetOMSServiceWithValidToken(myConnection, quavilorContainer)

                Dim stockHelper As New QuavilorStockHelper(myConnection)
                ' Stock rows are read through the caller's connection just before sending, so the
                ' send reflects the quantities at that moment.
                Dim quavilorOMSStockList As IQuavilorOMSStock() = stockHelper.GetQuavilorStockList()
                omsService.SendQuavilorStockQuantity(quavilorOMSStockList)
                ' message_id is read after the send, so it reflects what the container holds once
                ' SendQuavilorStockQuantity has returned.
                DoAddLog(String.Format("SendQuavilorStockQuantity messageID sent:{0}", quavilorContainer.message_id))

            Catch exAgg As AggregateException
                ' Flatten unwraps nested AggregateExceptions so each inner exception is visited
                ' once. The handler returns True for every one, so Handle rethrows nothing and the
                ' sub ends normally.
                exAgg.Flatten().Handle(Function(ex)
                                           ' For OMS web errors, the request and response details
                                           ' held by the container are logged after the message,
                                           ' recording the full exchange that failed.
                                           If TypeOf ex Is QuavilorOMSAPI_WebException Then
                                               Dim webEx As QuavilorOMSAPI_WebException = CType(ex, QuavilorOMSAPI_WebException)
                                               SyncErrorLog.AppendLine(webEx.Message)
                                               Dim omsWebRequestContainer = QuavilorOMS_WebRequestInfo_Container.GetInstance()
                                               SyncErrorLog.AppendLine(omsWebRequestContainer.RequestMessageInfo.ToString())
                                               SyncErrorLog.AppendLine(omsWebRequestContainer.RequestBody.ToString())
                                               SyncErrorLog.AppendLine(omsWebRequestContainer.ResponseMessageInfo.ToString())
                                               SyncErrorLog.AppendLine(omsWebRequestContainer.ResponseBody)
                                           Else
                                               SyncErrorLog.AppendLine(ex.ToString())
                                           End If
                                           Return True
                                       End Function)

            Catch ex As Exception
                ' Non-aggregate failures, including the token renewal exception, are logged
                ' through ToString, which includes the stack trace.
                SyncErrorLog.AppendLine(ex.ToString())
            End Try

        End With
    End Sub

    ''' <summary>
    ''' Requests a new POS token from Quavilor OMS using the Galsaro API token that belongs to the
    ''' username in OMS Setting. A missing username or token stops the job before any token request
    ''' is sent.
    ''' </summary>
    Public Sub DoProcess_QUAVILOR_OMS_RECEIVE_POS_TOKEN(ByVal myConnection As SqlConnection)

        With myConnection

            Try
                Dim quavilorContainer = QuavilorOMS_WebRequestInfo_Container.GetInstance()

                ' The token check runs before the setting is read, so an expired stored token is
                ' renewed even if the job then aborts for a missing username.
                Dim omsService As SmartQuavilorOMSService = GetOMSServiceWithValidToken(myConnection, quavilorContainer)

                'get servicekey from latest oms setting
                Dim quavilorOMSSetting As AcQuavilorOMSStoreSetting = AcQuavilorOMSStoreSetting.GetSettingFromDatabase(myConnection)
                Dim galsaroAPIUsername As String = quavilorOMSSetting.GalsaroWebAPIUsername
                ' An empty or whitespace username ends the job here with an error line and a
                ' "Process Aborted." log entry. Return leaves the Try normally, so nothing reaches
                ' the catches.
                If (String.IsNullOrWhiteSpace(galsaroAPIUsername)) Then
                    Dim errMsg As String = "Galsaro Web API Username is missing. Please ensure the correct Username is set in OMS Setting."
                    SyncErrorLog.AppendLine(errMsg)
                    DoAddLog("Process Aborted.")
                    Return
                End If

                'Get ServiceKey based on Galsaro Web API Username
                Dim tokenHelper As New GalsaroAPITokenHelper(myConnection)
                Dim galsaroAPIToken As String = tokenHelper.GetGalsaroAPITokenByUsername(galsaroAPIUsername)
                ' The same check applies to the token found for that username; no POS token
                ' request is sent without it.
                If (String.IsNullOrWhiteSpace(galsaroAPIToken)) Then
                    Dim errMsg As String = "Galsaro API Token is missing. Please ensure the correct Username is set in OMS Setting."
                    SyncErrorLog.AppendLine(errMsg)
                    DoAddLog("Process Aborted.")
                    Return
                End If

                Dim receivePOSTokenResponse = omsService.ReceivePOSToken(galsaroAPIToken)
                ' A failed response is not thrown. Its message_id and the response body from the
                ' container are logged instead, and the sub ends normally.
                If (receivePOSTokenResponse.IsRequestSuccess) Then
                    DoAddLog(String.Format("OMS Received new Token. messageID sent:{0}", quavilorContainer.message_id))
                Else
                    Dim errMsg As String = String.Format("OMS Failed to receive new Token. messageID sent:{0}. " & vbLf & "Error Response body: {1}", quavilorContainer.message_id, quavilorContainer.ResponseBody)
                    SyncErrorLog.AppendLine(errMsg)
                End If

            Catch exAgg As AggregateException
                exAgg.Flatten().Handle(Function(ex)
                                           If TypeOf ex Is QuavilorOMSAPI_WebException Then
                                               Dim webEx As QuavilorOMSAPI_WebException = CType(ex, QuavilorOMSAPI_WebException)
                                               ' This handler adds a job label and the full
                                               ' webEx.ToString, while the send-quantity handler
                                               ' logs only the message.
                                               SyncErrorLog.AppendLine("QUAVILOR_OMS_RECEIVE_POS_TOKEN")
                                               SyncErrorLog.AppendLine(webEx.ToString())
                                               Dim omsWebRequestContainer = QuavilorOMS_WebRequestInfo_Container.GetInstance()
                                               SyncErrorLog.AppendLine(omsWebRequestContainer.RequestMessageInfo.ToString())
                                               SyncErrorLog.AppendLine(omsWebRequestContainer.RequestBody.ToString())
                                               SyncErrorLog.AppendLine(omsWebRequestContainer.ResponseMessageInfo.ToString())
                                               SyncErrorLog.AppendLine(omsWebRequestContainer.ResponseBody)
                                           Else
                                               SyncErrorLog.AppendLine(ex.ToString())
                                           End If
                                           Return True
                                       End Function)

            Catch ex As Exception
                SyncErrorLog.AppendLine(ex.ToString())
            End Try

        End With
    End Sub

    ''' <summary>
    ''' Returns a Quavilor OMS service for this connection, renewing and storing the access and
    ''' refresh tokens first if the stored token has reached 30 days.
    ''' </summary>
    Private Function GetOMSServiceWithValidToken(currentConnection As SqlConnection, quavilorContainer As QuavilorOMS_WebRequestInfo_Container) As SmartQuavilorOMSService
        ' Reads the stored setting on each call; its TokenCreateDate decides whether renewal is
        ' due.
        Dim omsSetting = AcQuavilorOMSStoreSetting.GetSettingFromDatabase(currentConnection)
        Dim quavilorOMSService = New SmartQuavilorOMSService(currentConnection)

        ' Renewal is due once 30 days have passed. A token created 30 days before today at
        ' midnight sums to today and renews; one created 29 days ago sums to tomorrow and is kept.
        ' A time part delays it: created 30 days ago at 10:00 sums to today 10:00, later than
        ' Today.Date, so renewal waits a day.
        If (DateAdd(DateInterval.Day, 30, omsSetting.TokenCreateDate) <= Today.Date) Then
            Dim state As GetAllTokens_Response = quavilorOMSService.GetAllTokens()
            DoAddLog(String.Format("GetAllToken message_id: {0}", quavilorContainer.message_id))

            ' A Nothing response throws, and the calling job's catch logs it. The stored tokens
            ' are then left unchanged.
            If (state Is Nothing) Then
                Throw New Exception("Failed to get new QuavilorOMS token for send quantity, Do retry or Manually Request for token at Galsaro.")
            Else
                Dim accessToken As String = state.access_token
                Dim refreshToken As String = state.refresh_token

                Dim omsRepo As New QuavilorOMS_DbRepo(currentConnection)
                omsRepo.SaveToken(accessToken, refreshToken)
            End If

        End If
        ' The service is constructed again from the connection after any token save. The returned
        ' object is this second instance on both the renewal and no-renewal paths.
        quavilorOMSService = New SmartQuavilorOMSService(currentConnection)
        Return quavilorOMSService
    End Function

    ''' <summary>
    ''' Writes one progress line to the attached memo control, ending each with CRLF. When
    ''' mmProcessLog is Nothing, the text is dropped without error.
    ''' </summary>
    Private Sub DoAddLog(ByVal paramLog As String)
        If (mmProcessLog IsNot Nothing) Then
            mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbCrLf))
        End If
    End Sub

    ''' <summary>
    ''' Exports supplier data for each active WMSBCS project row returned for the
    ''' WMSBCS_EXP_SUPPLIER code, handing the row's export and import directories to a fresh
    ''' WMSBCSTaskManager. As in the finance export, a failing row rethrows, which stops the
    ''' remaining rows. The outer catch logs it, and the method returns False.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_SUPPLIER() As Boolean
        Dim IsSuccess As Boolean = False
        Dim SQL As String
        Dim dt As New DataTable
        Dim oDBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            oDBConnection.Open()
            SQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using MyCommand As New SqlDataAdapter(SQL, oDBConnection)
                MyCommand.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                MyCommand.SelectCommand.CommandTimeout = 600
                ' The supplier, customer and location exports call the same stored procedure and
                ' differ only in this task code.
                MyCommand.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_SUPPLIER.ToString())
                MyCommand.Fill(dt)
            End Using

            For Each dr As DataRow In dt.Rows
                Dim AcWMSBCSProjectMID As String = dr("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = dr("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                ' FileExportDirectory and FileImportDirectory become ExportPath and ImportPath; a
                ' DBNull directory arrives as an empty string.
                Dim ExportPath As String = dr("FileExportDirectory").ToString
                Dim ImportPath As String = dr("FileImportDirectory").ToString

                Try
                    Dim oStockTaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    oStockTaskManager.AcCompanyID = AcCompanyID
                    oStockTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    oStockTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oStockTaskManager.lblProgress = lblProgress
                    oStockTaskManager.pbarMaster = pbarMaster
                    ' Only lblProgress, pbarMaster and SyncErrorLog are shared with this task
                    ' manager; mmProcessLog is not assigned here.
                    oStockTaskManager.SyncErrorLog = SyncErrorLog
                    oStockTaskManager.SyncBy = "PROCESS MANAGER"
                    oStockTaskManager.ExportPath = ExportPath
                    oStockTaskManager.ImportPath = ImportPath


                    oStockTaskManager.DoTask_EXP_SUPPLIER()
                    ' Picks up the log reference the task manager holds after the task, as in the
                    ' finance export.
                    SyncErrorLog = oStockTaskManager.SyncErrorLog

                    oStockTaskManager = Nothing
                Catch ex As Exception
                    Dim errmsg As String = "Failed to export to WMS"
                    ' The inner exception is kept, but the outer catch logs only the combined
                    ' text, "Failed to export to WMS: " followed by the original message.
                    Throw New Exception(errmsg & ": " & ex.Message, ex)
                End Try
            Next

            '====== OPEN MODULE CONTROL FOR ALL COMPANY ==============

            IsSuccess = True
        Catch ex As Exception
            ' Only Message is logged here, without a stack trace, while the OMS jobs log
            ' ex.ToString.
            SyncErrorLog.AppendLine(ex.Message)
            IsSuccess = False
        Finally
            oDBConnection.Close()
        End Try

        Return IsSuccess
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_WMSBCS_EXP_SUPPLIER, but the stored procedure is filtered by the
    ''' WMSBCS_EXP_CUSTOMER code, and each row runs DoTask_EXP_CUSTOMER.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_CUSTOMER() As Boolean
        Dim IsSuccess As Boolean = False
        Dim SQL As String
        Dim dt As New DataTable
        Dim oDBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            oDBConnection.Open()
            SQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using MyCommand As New SqlDataAdapter(SQL, oDBConnection)
                MyCommand.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                MyCommand.SelectCommand.CommandTimeout = 600
                MyCommand.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_CUSTOMER.ToString())
                MyCommand.Fill(dt)
            End Using

            For Each dr As DataRow In dt.Rows
                Dim AcWMSBCSProjectMID As String = dr("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = dr("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                Dim ExportPath As String = dr("FileExportDirectory").ToString
                Dim ImportPath As String = dr("FileImportDirectory").ToString

                Try
                    Dim oStockTaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    oStockTaskManager.AcCompanyID = AcCompanyID
                    oStockTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    oStockTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oStockTaskManager.lblProgress = lblProgress
                    oStockTaskManager.pbarMaster = pbarMaster
                    oStockTaskManager.SyncErrorLog = SyncErrorLog
                    oStockTaskManager.SyncBy = "PROCESS MANAGER"
                    oStockTaskManager.ExportPath = ExportPath
                    oStockTaskManager.ImportPath = ImportPath


                    oStockTaskManager.DoTask_EXP_CUSTOMER()
                    SyncErrorLog = oStockTaskManager.SyncErrorLog

                    oStockTaskManager = Nothing
                Catch ex As Exception
                    ' The message already ends in a period when the colon is appended, giving
                    ' "Failed to export to WMS.: " followed by the original message.
                    Dim errmsg As String = "Failed to export to WMS."
                    Throw New Exception(errmsg & ": " & ex.Message, ex)
                End Try
            Next

            '====== OPEN MODULE CONTROL FOR ALL COMPANY ==============

            IsSuccess = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            IsSuccess = False
        Finally
            oDBConnection.Close()
        End Try

        Return IsSuccess
    End Function

    ''' <summary>
    ''' Same flow again for the WMSBCS_EXP_LOCATION code, running DoTask_EXP_LOCATION for each
    ''' returned row.
    ''' </summary>
    Public Function DoProcess_WMSBCS_EXP_LOCATION() As Boolean
        Dim IsSuccess As Boolean = False
        Dim SQL As String
        Dim dt As New DataTable
        Dim oDBConnection As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            oDBConnection.Open()
            SQL = "pfGetWMSBCSProjectTaskAsForActiveAutoTask"

            Using MyCommand As New SqlDataAdapter(SQL, oDBConnection)
                MyCommand.SelectCommand.CommandType = System.Data.CommandType.StoredProcedure
                MyCommand.SelectCommand.CommandTimeout = 600
                MyCommand.SelectCommand.Parameters.AddWithValue("AcWMSBCSTaskMID", WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_EXP_LOCATION.ToString())
                MyCommand.Fill(dt)
            End Using

            ' Rows run in the order the stored procedure returns them. Companies exported before a
            ' failing row keep their exports, and later rows are not attempted.
            For Each dr As DataRow In dt.Rows
                Dim AcWMSBCSProjectMID As String = dr("AcWMSBCSProjectMID").ToString
                Dim AcWMSBCSTaskMID As String = dr("AcWMSBCSTaskMID").ToString
                Dim AcCompanyID As String = dr("AcCompanyID").ToString
                Dim ExportPath As String = dr("FileExportDirectory").ToString
                Dim ImportPath As String = dr("FileImportDirectory").ToString

                Try
                    Dim oStockTaskManager As New WMSBCSTaskManager(FAcDBConnection)
                    oStockTaskManager.AcCompanyID = AcCompanyID
                    oStockTaskManager.AcWMSBCSProjectMID = AcWMSBCSProjectMID
                    oStockTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                    oStockTaskManager.lblProgress = lblProgress
                    oStockTaskManager.pbarMaster = pbarMaster
                    oStockTaskManager.SyncErrorLog = SyncErrorLog
                    oStockTaskManager.SyncBy = "PROCESS MANAGER"
                    oStockTaskManager.ExportPath = ExportPath
                    oStockTaskManager.ImportPath = ImportPath


                    oStockTaskManager.DoTask_EXP_LOCATION()
                    SyncErrorLog = oStockTaskManager.SyncErrorLog

                    oStockTaskManager = Nothing
                Catch ex As Exception
                    Dim errmsg As String = "Failed to export to WMS."
                    Throw New Exception(errmsg & ": " & ex.Message, ex)
                End Try
            Next

            '====== OPEN MODULE CONTROL FOR ALL COMPANY ==============

            IsSuccess = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            IsSuccess = False
        Finally
            oDBConnection.Close()
        End Try

        ' True only if the query and every row's task finished without an exception.
        Return IsSuccess
    End Function

End Class

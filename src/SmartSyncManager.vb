' Runs per-store marketplace and POS jobs against a SQL Server connection supplied by the caller:
' downloading Xilnex outlets and sales, refreshing Lazada access tokens, and exporting Lazada
' products to one Excel file per store. Each job first reads its store rows into a DataTable. It
' then loops over them, building a store object and a manager for each row, and hands the form's
' progress label, bar and log to the helpers. Application.DoEvents keeps the form responsive
' between steps. The Xilnex jobs return "True" or "False" through CStr, and the Lazada jobs return
' accumulated error text, where an empty string means nothing failed.
Imports System.Text

Partial Public Class SmartSyncManager
    Private Const SSOP_ALL_COMPANIES_KEY As String = "|*"
    Private Const ShopifyChannelID As String = "SHOPIFY"
    Private Const ShopifyOrderPollOverlapMinutes As Integer = 10
    Private Const ShopifyMaxPushAttempts As Integer = 2
    ''' <summary>
    ''' Handed to DownloadXilnexSales alongside the caller's SqlConnection, so the sales download
    ''' works with both connections.
    ''' </summary>
    Private FAcDBConnection As AcDBConnection
    ''' <summary>
    ''' Being Shared, each of these flags and task strings holds one value across all
    ''' SmartSyncManager instances in the process, starting at zero or empty.
    ''' </summary>
    Private Shared _postGrabMartOrderRunning As Integer = 0
    Private Shared _updateGrabMartMenuItemRunning As Integer = 0
    Private Shared _grabMartRefreshTokenRunning As Integer = 0
    Private Shared _noticeGrabMartNewMenuRunning As Integer = 0
    Private Shared _grabMartCampaignRunning As Integer = 0
    Private Shared _grabMartCampaignRunningTask As String = String.Empty
    Private Shared _updateGrabMartMenuItemModifierRunning As Integer = 0
    Private Shared _grabFoodRefreshTokenRunning As Integer = 0
    Private Shared _noticeGrabFoodNewMenuRunning As Integer = 0
    Private Shared _grabFoodMenuSyncStateRunning As Integer = 0
    Private Shared _updateGrabFoodMenuItemRunning As Integer = 0
    Private Shared _updateGrabFoodMenuItemModifierRunning As Integer = 0
    Private Shared _grabFoodCampaignRunning As Integer = 0
    Private Shared _grabFoodCampaignRunningTask As String = String.Empty
    Private Shared _sspFileSyncRunning As Integer = 0
    ''' <summary>
    ''' Reads every active Xilnex store (IsActive = 'Y') and refreshes each one's outlet list
    ''' through SmartXilnexHelper.DownloadAndUpdateOutletList. With no active rows the loop is
    ''' skipped and the method returns "True".
    ''' </summary>
    Public Function DoProcess_Download_Xilnext_Locations(ByVal paramConnection As System.Data.SqlClient.SqlConnection) As String
        Dim sqlConn As System.Data.SqlClient.SqlConnection
        Dim sSQL As String
        Dim tblSetting As New System.Data.DataTable
        Dim vSuccess As Boolean

        sqlConn = paramConnection

        sSQL = "SELECT * FROM AcXilnexStore WHERE IsActive = 'Y'"
        ' Fill opens the connection if it is closed and restores its prior state afterwards, so
        ' the caller may pass an open or a closed connection.
        Using sqlDA As New System.Data.SqlClient.SqlDataAdapter(sSQL, sqlConn)
            sqlDA.Fill(tblSetting)
            Application.DoEvents()
        End Using

        vSuccess = True
        ' vSuccess is overwritten for each store, so the returned value reflects the last store
        ' whose call returned. A store that throws is logged and sets the value to False.
        For Each dRowSetting As System.Data.DataRow In tblSetting.Rows
            Dim xilnexStore As SmartXilnexStore = New SmartXilnexStore(dRowSetting)
            Dim xilnexManager As ValbeRo.Xilnex.SmartXilnexManager = New Xilnex.SmartXilnexManager(xilnexStore, paramConnection)
            If Not xilnexManager Is Nothing Then
                ' The helper receives the form's label, progress bar and log memo, so the download
                ' reports its own progress on the shared UI controls.
                Dim xilnexHelper As ValbeRo.Xilnex.SmartXilnexHelper = New Xilnex.SmartXilnexHelper(xilnexManager, Me.lblProgress, Me.pbarMaster, Me.mmProcessLog)
                Try
                    vSuccess = xilnexHelper.DownloadAndUpdateOutletList(xilnexStore, paramConnection)
                Catch ex As Exception
                    vSuccess = False
                    DoAddLog(String.Format("Error on [Download Xilnex Outlets] {0}", ex.Message))
                End Try
            End If
        Next
        ' The bar is forced to 100 of 100 after the loop whatever the per-store results were, so
        ' "Process Completed" also shows when stores failed.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()
        Return CStr(vSuccess)
    End Function
    ''' <summary>
    ''' Same active-store loop as the outlet download, but each store's sales are downloaded first
    ''' and the returned log IDs are then imported by a stored procedure.
    ''' </summary>
    Public Function DoProcess_Download_Xilnext_Sales(ByVal paramConnection As System.Data.SqlClient.SqlConnection) As String
        Dim sqlConn As System.Data.SqlClient.SqlConnection
        Dim sSQL As String
        Dim tblSetting As New System.Data.DataTable
        Dim vSuccess As Boolean

        sqlConn = paramConnection
        ' Declared once outside the loop, so the same variable is passed by each store's download
        ' call.
        Dim vErrorMessage As String = ""
        sSQL = "SELECT * FROM AcXilnexStore WHERE IsActive = 'Y'"
        Using sqlDA As New System.Data.SqlClient.SqlDataAdapter(sSQL, sqlConn)
            sqlDA.Fill(tblSetting)
            Application.DoEvents()
        End Using

        vSuccess = True
        For Each dRowSetting As System.Data.DataRow In tblSetting.Rows
            Dim xilnexStore As SmartXilnexStore = New SmartXilnexStore(dRowSetting)
            Dim xilnexManager As ValbeRo.Xilnex.SmartXilnexManager = New Xilnex.SmartXilnexManager(xilnexStore, paramConnection)
            If Not xilnexManager Is Nothing Then
                Dim xilnexHelper As ValbeRo.Xilnex.SmartXilnexHelper = New Xilnex.SmartXilnexHelper(xilnexManager, Me.lblProgress, Me.pbarMaster, Me.mmProcessLog)
                Try
                    ' A fresh list for each store, so the import loop below only sees log IDs
                    ' produced by this store's download.
                    Dim lstLogID As New List(Of String)
                    ' The result is reassigned for each store, and an import failure then lowers
                    ' it to False. If store A fails an import and store B then downloads cleanly,
                    ' the method returns "True".
                    vSuccess = xilnexHelper.DownloadXilnexSales(xilnexStore, paramConnection, FAcDBConnection, lstLogID, vErrorMessage)
                    ' Each downloaded log batch is imported as cash sales after the download call
                    ' returns. An exception in one import is logged and the remaining log IDs for
                    ' this store are still imported.
                    For Each vLogID As String In lstLogID
                        Try
                            ' The log ID is bound through SetParameter rather than concatenated
                            ' into the EXEC text.
                            Dim vImportCommand As New SymeTra("EXEC pfImportCusCashSalesByAcXilnexSalesMID @LogID#s")
                            vImportCommand.SetParameter("LogID", vLogID, True)
                            vImportCommand.ExecuteNonQueryCommand(paramConnection)
                        Catch exImport As Exception
                            vSuccess = False
                            DoAddLog(String.Format("Error on [Import Xilnex Sales] LogID {0}: {1}", vLogID, exImport.Message))
                        End Try
                    Next
                Catch ex As Exception
                    vSuccess = False
                    DoAddLog(String.Format("Error on [Download Xilnex Sales] {0}", ex.Message))
                End Try
            End If
        Next
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()
        Return CStr(vSuccess)
    End Function
    ''' <summary>
    ''' For every Lazada store row with an ID, requests a new token pair and stores it through
    ''' pfAcLazadaStoreRefreshToken. The returned text holds one failed AcLazadaStoreID per line and
    ''' is empty when every refresh succeeded or there were no rows.
    ''' </summary>
    Public Function DoProcess_Refresh_Lazada_Sync_Access_Token(ByVal paramConnection As System.Data.SqlClient.SqlConnection) As String
        Dim sqlConn As System.Data.SqlClient.SqlConnection
        Dim dtLazadaStore As New System.Data.DataTable

        sqlConn = paramConnection
        Using dsLazadaStore As New System.Data.SqlClient.SqlDataAdapter("SELECT * FROM AcLazadaStore WHERE AcLazadaStoreID IS NOT NULL", sqlConn)
            dsLazadaStore.Fill(dtLazadaStore)
            Application.DoEvents()
        End Using

        Dim vRowCount As Integer = 0
        Dim vErrorLine As New StringBuilder
        ' The counter is advanced in both branches, so each row is attempted exactly once.
        While vRowCount < dtLazadaStore.Rows.Count

            Dim rowLazadaStore As System.Data.DataRow = dtLazadaStore.Rows(vRowCount)

            Dim vLazadaOPStore As SmartLazadaOPStore = New SmartLazadaOPStore(rowLazadaStore)
            Dim vSmartLazadaManager As New SmartLazadaOPManager(vLazadaOPStore)

            Dim vLazadaRefreshToken As SmartLazadaOP_SystemAPI_RefreshAccessToken = Nothing
            Dim vLZDErrorResponse As SmartLazadaOP_ErrorResponse = Nothing

            Dim vZZErrorMessage As String = String.Empty
            Dim vRZResponseString As String = String.Empty

            If vSmartLazadaManager.GetRefreshToken(vLazadaRefreshToken, vLZDErrorResponse, vZZErrorMessage, vRZResponseString) Then
                'pfAcLazadaStoreRefreshToken
                Dim sqlCmd As System.Data.SqlClient.SqlCommand
                Dim sSQL As String = "pfAcLazadaStoreRefreshToken"
                sqlCmd = New System.Data.SqlClient.SqlCommand(sSQL, sqlConn)
                sqlCmd.CommandType = System.Data.CommandType.StoredProcedure
                ' 600 seconds replaces the SqlCommand default of 30 seconds.
                sqlCmd.CommandTimeout = 600

                With sqlCmd.Parameters
                    .AddWithValue("LazadaAccessToken", vLazadaRefreshToken.Access_Token)
                    .AddWithValue("AccessTokenExpireIn", vLazadaRefreshToken.Expires_In)
                    .AddWithValue("AccessTokenDateGenerated", Now)
                    ' Expiry is Now plus the lifetime in seconds; an Expires_In of 604800 gives an
                    ' expiry seven days later. Now is read separately for each parameter, so the
                    ' generated and expiry times can differ by a fraction of a second.
                    .AddWithValue("AccessTokenDateExpiry", Now.AddSeconds(vLazadaRefreshToken.Expires_In))
                    .AddWithValue("RefreshToken", vLazadaRefreshToken.Refresh_Token)
                    .AddWithValue("RefreshTokenExpireIn", vLazadaRefreshToken.Refresh_Expires_In)
                    .AddWithValue("RefreshTokenDateGenerated", Now)
                    .AddWithValue("RefreshTokenExpiryDate", Now.AddSeconds(vLazadaRefreshToken.Refresh_Expires_In))
                    .AddWithValue("AccessTokenCountry", vLazadaRefreshToken.Country)
                    .AddWithValue("AccessTokenAccount", vLazadaRefreshToken.Account)
                    ' Only the first entry of Country_User_Info_List supplies the seller, user and
                    ' short code. An empty list raises an exception that leaves this method,
                    ' because nothing here catches it.
                    .AddWithValue("AccessTokenSellerID", vLazadaRefreshToken.Country_User_Info_List(0).Seller_ID)
                    .AddWithValue("AccessTokenUserID", vLazadaRefreshToken.Country_User_Info_List(0).User_ID)
                    .AddWithValue("AccessTokenShortCode", vLazadaRefreshToken.Country_User_Info_List(0).Short_Code)
                    ' The store and company IDs are sent as strings taken from the current row.
                    .AddWithValue("AcLazadaStoreID", rowLazadaStore("AcLazadaStoreID").ToString)
                    .AddWithValue("AcCompanyID", rowLazadaStore("AcCompanyID").ToString)
                End With
                sqlCmd.ExecuteNonQuery()
                vRowCount = vRowCount + 1
            Else
                If vRowCount >= dtLazadaStore.Rows.Count Then
                    Exit While
                Else
                    vRowCount = vRowCount + 1
                    ' A failed refresh writes nothing to the database and records only the store
                    ' ID; the error details from GetRefreshToken are not added to the returned
                    ' text.
                    vErrorLine.AppendLine(rowLazadaStore("AcLazadaStoreID").ToString)
                End If
            End If

        End While

        Return vErrorLine.ToString
    End Function
    ''' <summary>
    ''' Runs the caller's SQL script, then splits the result by AcLazadaStoreID and renders each
    ''' group through the FlexCel template into its own xlsx file. Any exception ends the whole
    ''' export, and the script and message are returned as error text.
    ''' </summary>
    Public Function DoProcess_Export_Lazada_Products_To_Excel(ByVal paramExportScript As String, ByVal paramConnection As System.Data.SqlClient.SqlConnection) As String
        Dim sqlConn As System.Data.SqlClient.SqlConnection
        Dim sqlCmd As System.Data.SqlClient.SqlCommand
        Dim vExportScript As String
        Dim vErrorLine As New StringBuilder

        sqlConn = paramConnection
        vExportScript = paramExportScript

        Try
            DoAddLog(String.Format("Executing Export Data (Excel): {1}...{0}{0}{2}", vbCrLf, "Export Lazada Products to Excel", vExportScript))
            ' The adapter's SelectCommand is replaced by a command with a 600-second timeout, so
            ' long export scripts are not cut off at the 30-second default.
            Using sqlDA As New System.Data.SqlClient.SqlDataAdapter(vExportScript, sqlConn)
                sqlCmd = New System.Data.SqlClient.SqlCommand
                With sqlCmd
                    .Connection = sqlConn
                    .CommandTimeout = 600
                    .CommandType = System.Data.CommandType.Text
                    .CommandText = vExportScript
                End With
                sqlDA.SelectCommand = sqlCmd

                Dim dtOutput As System.Data.DataTable = New System.Data.DataTable
                sqlDA.Fill(dtOutput)

                Dim sReportTemplateFile As String
                sReportTemplateFile = String.Format("{0}\{1}", Application.StartupPath, "Export Template\Marketplace\Lazada\LazadaProducts.xls")

                Dim xcelReport As FlexCel.Report.FlexCelReport = New FlexCel.Report.FlexCelReport(True)
                Dim vExportFile As String = String.Empty

                dtOutput.TableName = "LazadaProducts"
                Dim vTableName As String = "Lazada"
                ' ToTable(True, ...) yields the distinct store IDs. Result rows with IDs A, A and
                ' B give two iterations and two files. The script must return an AcLazadaStoreID
                ' column, or the exception is caught below.
                For Each rowStore As DataRow In dtOutput.DefaultView.ToTable(True, "AcLazadaStoreID").Rows

                    Dim vLazadaStoreID As String = rowStore("AcLazadaStoreID").ToString
                    Dim vFilterString As String = $"AcLazadaStoreID = '{vLazadaStoreID}'"

                    ' Clone copies only the schema, and ImportRow then adds the rows matching this
                    ' store, so each workbook holds a single store's products.
                    Dim vNewTable As DataTable = dtOutput.Clone
                    Dim vFilteredRows() As DataRow = dtOutput.Select(vFilterString)
                    For Each row As DataRow In vFilteredRows
                        vNewTable.ImportRow(row)
                    Next

                    ' Each store's table is added to the same FlexCelReport instance, always under
                    ' the name Lazada.
                    xcelReport.AddTable(vTableName, vNewTable)
                    'Save
                    vExportFile = $"{Application.StartupPath}\Export Template\Marketplace\Lazada\({vLazadaStoreID}) Lazada Products.xlsx"
                    sReportTemplateFile = String.Format("{0}\Export Template\Marketplace\Lazada\{1}", Application.StartupPath, "LazadaProductTemplate.xls")

                    xcelReport.Run(sReportTemplateFile, vExportFile)
                    Application.DoEvents()
                Next
            End Using

        Catch ex As Exception
            ' The full script is written before the message, so the failing query can be seen in
            ' the returned text.
            vErrorLine.AppendLine(String.Format("Error on [Export Data] {0}{1}{2}", vExportScript, vbCrLf, ex.Message))
        End Try

        Return vErrorLine.ToString
    End Function
End Class

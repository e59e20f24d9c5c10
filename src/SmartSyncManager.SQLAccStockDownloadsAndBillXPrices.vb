' Runs scheduled sync jobs for the process manager. Four jobs pull data from SQL Accounting for
' each project set up for a task, and one pushes changed product prices to BillX stores. The SQL
' Accounting jobs look up project rows with a stored procedure keyed by a task enum name. For each
' row they open a SQL Accounting connection and pass it, with the company and project IDs, the
' progress controls and the shared SyncErrorLog, to a task manager that does the work. The BillX
' job reads active stores, finds products whose stored prices differ from their current prices,
' uploads each one and writes the outcome back to AcBillXProductAs. Each job uses one local
' database connection for its whole run, closes it in Finally, and returns True only when no
' exception reaches its outer Catch.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Text
Imports CsvHelper
Imports System.Security.Cryptography
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports SmartEInvoiceRestClient

Partial Public Class SmartSyncManager

#Region "Init Variables"

#End Region

    ''' <summary>
    ''' Calls the task manager's DoTask_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE once for each project row
    ''' returned for this task ID. Each row gets its own SQL Accounting connection and task manager,
    ''' and only SyncErrorLog carries over from one row to the next.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE() As Boolean
        Dim ret As Boolean = False

        Dim dt As New DataTable

        Dim sqlConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            sqlConnection.Open()

            ' The procedure receives the task ID as the enum member's name string, so renaming
            ' that member changes which rows come back. An empty result skips the loop, and the
            ' method still returns True.
            Dim sql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sql, sqlConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' CommandTimeout is in seconds, so the lookup may take up to ten minutes before it
                ' fails with a SqlException, which the outer Catch logs.
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE.ToString)
                da.Fill(dt)
            End Using

            For Each dr As DataRow In dt.Rows

                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = dr.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = dr.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = dr.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = dr.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = dr.Item("SQLAccUserPassword").ToString

                ' Connection details come from the row as strings. A DBNull column becomes an
                ' empty string through ToString rather than throwing.
                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    ' The task runs only when DoInitializeConnection reports True for this row's
                    ' settings.
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then

                        ' The task manager is given FAcDBConnection, not the sqlConnection opened
                        ' above.
                        Dim MySQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySQLAccountingTaskManager.AcCompanyID = AcCompanyID
                        MySQLAccountingTaskManager.AcSQLAccProjectMID = AcSQLAccProjectMID
                        ' The trigger method, progress controls and error log are this class's
                        ' own, so the task reports into the same UI and log.
                        MySQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                        MySQLAccountingTaskManager.lblProgress = lblProgress
                        MySQLAccountingTaskManager.pbarMaster = pbarMaster
                        MySQLAccountingTaskManager.SyncErrorLog = SyncErrorLog
                        MySQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"
                        ' Both the COM server and the manager that owns it must be set before the
                        ' DoTask call, so the task works over the connection just opened.
                        MySQLAccountingTaskManager.MyComServer = MySQLAccountingManager.MyComServer
                        MySQLAccountingTaskManager.MySQLAccountingManager = MySQLAccountingManager
                        MySQLAccountingTaskManager.DoTask_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE()
                        ' Reading SyncErrorLog back keeps whatever log object the task manager
                        ' holds after the task, so later rows and the outer Catch append to it.
                        SyncErrorLog = MySQLAccountingTaskManager.SyncErrorLog
                        MySQLAccountingTaskManager = Nothing
                    Else
                        Dim msg As String = "Failed to connect to SQL Accounting."
                        ' Throwing ends the For Each through the outer Catch, so the remaining
                        ' companies are not attempted on this run. The outer Catch writes the
                        ' message to SyncErrorLog.
                        Throw New Exception(msg)
                    End If
                Finally
                    ' Release runs whether the connect failed, the task threw or it finished, so
                    ' no row leaves its SQL Accounting session open when the loop moves on or
                    ' exits.
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ' Reached only after every project row ran without throwing.
            ret = True
        Catch ex As Exception
            ' The exception message is added to SyncErrorLog, after what the task manager wrote
            ' there.
            ret = False
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closing in Finally also covers the path where Open itself failed; Close on a
            ' connection that never opened does nothing.
            sqlConnection.Close()
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Same per-project flow as the transfer download, but it selects rows for
    ''' SQLACC_DOWNLOAD_STOCK and runs DoTask_DOWNLOAD_STOCK.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK() As Boolean
        Dim ret As Boolean = False

        Dim dt As New DataTable

        Dim sqlConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            sqlConnection.Open()

            Dim sql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sql, sqlConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK.ToString)
                da.Fill(dt)
            End Using

            For Each dr As DataRow In dt.Rows

                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = dr.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = dr.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = dr.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = dr.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = dr.Item("SQLAccUserPassword").ToString

                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then

                        Dim MySQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySQLAccountingTaskManager.AcCompanyID = AcCompanyID
                        MySQLAccountingTaskManager.AcSQLAccProjectMID = AcSQLAccProjectMID
                        MySQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                        MySQLAccountingTaskManager.lblProgress = lblProgress
                        MySQLAccountingTaskManager.pbarMaster = pbarMaster
                        MySQLAccountingTaskManager.SyncErrorLog = SyncErrorLog
                        MySQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"
                        MySQLAccountingTaskManager.MyComServer = MySQLAccountingManager.MyComServer
                        MySQLAccountingTaskManager.MySQLAccountingManager = MySQLAccountingManager
                        MySQLAccountingTaskManager.DoTask_DOWNLOAD_STOCK()
                        SyncErrorLog = MySQLAccountingTaskManager.SyncErrorLog
                        MySQLAccountingTaskManager = Nothing
                    Else
                        Dim msg As String = "Failed to connect to SQL Accounting."
                        Throw New Exception(msg)
                    End If
                Finally
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ret = True
        Catch ex As Exception
            ' The message goes after anything the task manager already wrote. Its order relative
            ' to clearing ret does not change the result.
            SyncErrorLog.AppendLine(ex.Message)
            ret = False
        Finally
            sqlConnection.Close()
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Same flow for the SQLACC_DOWNLOAD_STOCK_CUSTOM_01 task ID, calling
    ''' DoTask_DOWNLOAD_STOCK_CUSTOM_01 for each returned project.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01() As Boolean
        Dim ret As Boolean = False

        Dim dt As New DataTable

        Dim sqlConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            sqlConnection.Open()

            Dim sql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sql, sqlConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_CUSTOM_01.ToString)
                da.Fill(dt)
            End Using

            For Each dr As DataRow In dt.Rows

                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = dr.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = dr.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = dr.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = dr.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = dr.Item("SQLAccUserPassword").ToString

                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then

                        Dim MySQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySQLAccountingTaskManager.AcCompanyID = AcCompanyID
                        MySQLAccountingTaskManager.AcSQLAccProjectMID = AcSQLAccProjectMID
                        MySQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                        MySQLAccountingTaskManager.lblProgress = lblProgress
                        MySQLAccountingTaskManager.pbarMaster = pbarMaster
                        MySQLAccountingTaskManager.SyncErrorLog = SyncErrorLog
                        MySQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"
                        MySQLAccountingTaskManager.MyComServer = MySQLAccountingManager.MyComServer
                        MySQLAccountingTaskManager.MySQLAccountingManager = MySQLAccountingManager
                        MySQLAccountingTaskManager.DoTask_DOWNLOAD_STOCK_CUSTOM_01()
                        SyncErrorLog = MySQLAccountingTaskManager.SyncErrorLog
                        MySQLAccountingTaskManager = Nothing
                    Else
                        Dim msg As String = "Failed to connect to SQL Accounting."
                        Throw New Exception(msg)
                    End If
                Finally
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ret = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            ret = False
        Finally
            sqlConnection.Close()
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Same flow again for SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01. A project gets this balance
    ''' download only if the procedure returns it for that task ID.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01() As Boolean
        Dim ret As Boolean = False

        Dim dt As New DataTable

        Dim sqlConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            sqlConnection.Open()

            Dim sql As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using da As New SqlDataAdapter(sql, sqlConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                da.SelectCommand.Parameters.AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01.ToString)
                da.Fill(dt)
            End Using

            For Each dr As DataRow In dt.Rows

                Dim AcCompanyID As String = dr.Item("AcCompanyID").ToString
                Dim AcSQLAccProjectMID As String = dr.Item("AcSQLAccProjectMID").ToString
                Dim SQLAccDCFFullName As String = dr.Item("SQLAccDCFFullName").ToString
                Dim SQLAccDBName As String = dr.Item("SQLAccDBName").ToString
                Dim SQLAccUserName As String = dr.Item("SQLAccUserName").ToString
                Dim SQLAccUserPassword As String = dr.Item("SQLAccUserPassword").ToString

                Dim MySQLAccountingManager As New SQLAccountingManager(SQLAccDCFFullName, SQLAccDBName, SQLAccUserName, SQLAccUserPassword)
                Try
                    If MySQLAccountingManager.DoInitializeConnection(True) = True Then

                        Dim MySQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        MySQLAccountingTaskManager.AcCompanyID = AcCompanyID
                        MySQLAccountingTaskManager.AcSQLAccProjectMID = AcSQLAccProjectMID
                        MySQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                        MySQLAccountingTaskManager.lblProgress = lblProgress
                        MySQLAccountingTaskManager.pbarMaster = pbarMaster
                        MySQLAccountingTaskManager.SyncErrorLog = SyncErrorLog
                        MySQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"
                        MySQLAccountingTaskManager.MyComServer = MySQLAccountingManager.MyComServer
                        MySQLAccountingTaskManager.MySQLAccountingManager = MySQLAccountingManager
                        MySQLAccountingTaskManager.DoTask_DOWNLOAD_STOCK_BALANCE_CUSTOM_01()
                        SyncErrorLog = MySQLAccountingTaskManager.SyncErrorLog
                        MySQLAccountingTaskManager = Nothing
                    Else
                        Dim msg As String = "Failed to connect to SQL Accounting."
                        Throw New Exception(msg)
                    End If
                Finally
                    MySQLAccountingManager.DoReleaseConnection()
                End Try

            Next

            ret = True
        Catch ex As Exception
            SyncErrorLog.AppendLine(ex.Message)
            ret = False
        Finally
            sqlConnection.Close()
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Pushes price changes to BillX one product at a time and records every attempt in
    ''' AcBillXProductAs. A product keeps its price difference, and so stays selectable, until an
    ''' upload for it succeeds.
    ''' </summary>
    Public Function DoProcess_BILLX_Upload_New_Price_Products() As Boolean
        Dim ret As Boolean = False

        Dim dt As New DataTable

        Dim sqlConnection As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try
            sqlConnection.Open()
            ' Only stores flagged both active and enabled for price uploads are read. Each store
            ' brings its own API URL, access token, merchant ID and company.
            Dim sql As String = "SELECT AcBillXStoreID, BillXMerchantID, BillXAPIUrl, BillXAPIAccessToken, AcCompanyID FROM AcBillXStore " & _
                "WHERE IsActive = 'Y' AND IsEnableUploadNewPriceProducts = 'Y'"

            Using cmdSP As New SqlDataAdapter(sql, sqlConnection)
                cmdSP.SelectCommand.CommandType = CommandType.Text
                cmdSP.SelectCommand.CommandTimeout = 600
                cmdSP.Fill(dt)
            End Using

            ' Stores are handled one after another on the same connection. Each store's changed
            ' products are fetched before any of its uploads begin.
            For Each dr1 As DataRow In dt.Rows

                Dim AcBillXStoreID As String = dr1.Item("AcBillXStoreID").ToString
                Dim AcCompanyID As String = dr1.Item("AcCompanyID").ToString
                Dim BillXMerchantID As String = dr1.Item("BillXMerchantID").ToString
                Dim BillXAPIUrl As String = dr1.Item("BillXAPIUrl").ToString
                Dim BillXAPIAccessToken As String = dr1.Item("BillXAPIAccessToken").ToString

                Dim dtProduct As New DataTable

                ' A product is selected when any of its five StockPrice values differs from the
                ' matching CurrentStockPrice. In SQL a NULL on either side of <> gives unknown, so
                ' a NULL pair does not select the row by itself. The JOIN drops products with no
                ' AcStockCompany row for that stock and UOM. The ORDER BY fixes the upload order
                ' shown in the progress label.
                Dim sqlProductAs As String = "SELECT a.AcBillXStoreID, a.AcStockID, a.AcStockUOMID, a.AcStockUOMDesc," & _
                                                    " a.StockDescription1, a.CurrentStockPrice1, a.StockPrice1," & _
                                                    " a.CurrentStockPrice2, a.StockPrice2, a.CurrentStockPrice3, a.StockPrice3," & _
                                                    " a.CurrentStockPrice4, a.StockPrice4, a.CurrentStockPrice5, a.StockPrice5," & _
                                                    " a.AcBillXCategoryID, a.AcStockColorID, a.AcStockSizeID, a.StockArticleNo," & _
                                                    " a.StockIsActive, a.StockBarcode, a.AcStockBrandID, a.AcStockBrandDesc," & _
                                                    " a.AcStockCategoryID, a.StockNotes, a.StockIsOpenPrice" & _
                                                    " FROM Acvw_AcBillXProductAs a" & _
                                                    " JOIN AcStockCompany s ON a.AcStockID = s.AcStockID AND a.AcStockUOMID = s.AcStockUOMID" & _
                                                    " WHERE a.AcBillXStoreID = @AcBillXStoreID AND a.AcCompanyID = @AcCompanyID" & _
                                                    " AND ((a.StockPrice1 <> a.CurrentStockPrice1) OR (a.StockPrice2 <> a.CurrentStockPrice2) OR (a.StockPrice3 <> a.CurrentStockPrice3)" & _
                                                    " OR (a.StockPrice4 <> a.CurrentStockPrice4) OR (a.StockPrice5 <> a.CurrentStockPrice5))" & _
                                                    " AND a.AcBillXCategoryID <> @AcBillXCategoryID" & _
                                                    " ORDER BY a.AcStockID, a.AcStockUOMID"

                Using daProduct As New SqlDataAdapter(sqlProductAs, sqlConnection)
                    daProduct.SelectCommand.CommandType = CommandType.Text
                    daProduct.SelectCommand.CommandTimeout = 600
                    With daProduct.SelectCommand.Parameters
                        .AddWithValue("AcBillXStoreID", AcBillXStoreID)
                        .AddWithValue("AcCompanyID", AcCompanyID)
                        ' Products in category '-99' are always excluded by the <> filter.
                        .AddWithValue("AcBillXCategoryID", "-99")
                    End With
                    daProduct.Fill(dtProduct)
                End Using

                Dim iCount As Integer = 0
                Dim iCountTo As Integer = dtProduct.Rows.Count
                ' The progress bar restarts for each store, with its maximum set to that store's
                ' product count. A store with nothing changed leaves it at 0 of 0.
                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = iCountTo

                For Each dr As DataRow In dtProduct.Rows
                    Dim AcStockID As String = dr.Item("AcStockID").ToString
                    Dim AcStockUOMID As String = dr.Item("AcStockUOMID").ToString

                    ' Convert.ToDecimal on a NULL column throws InvalidCastException, as does CStr
                    ' on a NULL StockIsOpenPrice below. Either one escapes the per-product
                    ' handlers and ends the whole run through the outer Catch.
                    Dim CurrentStockPrice1 As Decimal = Convert.ToDecimal(dr.Item("CurrentStockPrice1"))
                    Dim CurrentStockPrice2 As Decimal = Convert.ToDecimal(dr.Item("CurrentStockPrice2"))
                    Dim CurrentStockPrice3 As Decimal = Convert.ToDecimal(dr.Item("CurrentStockPrice3"))
                    Dim CurrentStockPrice4 As Decimal = Convert.ToDecimal(dr.Item("CurrentStockPrice4"))
                    Dim CurrentStockPrice5 As Decimal = Convert.ToDecimal(dr.Item("CurrentStockPrice5"))

                    Dim StockIsOpenPrice As String = CStr(dr.Item("StockIsOpenPrice"))

                    iCount += 1
                    lblProgress.Text = String.Format("Uploading Stock ID: {0} UOM {1}...[{2}/{3}]", AcStockID, AcStockUOMID, iCount.ToString, iCountTo.ToString)
                    pbarMaster.Position += 1
                    ' The label and bar advance before the upload. DoEvents lets the form repaint
                    ' them during this long loop.
                    Application.DoEvents()

                    ' The request carries the CurrentStockPrice values, which are the prices to
                    ' publish. The StockPrice columns are refreshed only after a successful
                    ' upload.
                    Dim paramApiUploadNewPriceProduct As New BillX_POST_ApiUploadProductPrice_Request
                    paramApiUploadNewPriceProduct.AcStockID = AcStockID
                    paramApiUploadNewPriceProduct.AcStockUOMID = AcStockUOMID

                    ' Prices are formatted with the invariant culture, so the decimal separator is
                    ' always a dot whatever the machine's regional settings.
                    paramApiUploadNewPriceProduct.StockPrice1 = CurrentStockPrice1.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    paramApiUploadNewPriceProduct.StockPrice2 = CurrentStockPrice2.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    paramApiUploadNewPriceProduct.StockPrice3 = CurrentStockPrice3.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    paramApiUploadNewPriceProduct.StockPrice4 = CurrentStockPrice4.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    paramApiUploadNewPriceProduct.StockPrice5 = CurrentStockPrice5.ToString(System.Globalization.CultureInfo.InvariantCulture)

                    ' The open-price flag is sent as the raw string read from the row.
                    paramApiUploadNewPriceProduct.IsOpenPrice = StockIsOpenPrice

                    Dim accessToken As String = BillXAPIAccessToken
                    ' A new API manager is built for every product from the store's URL, token and
                    ' merchant ID. It is created outside the Try, so an error here ends the run.
                    Dim BillXAPIManager1 As New BillXAPIManager(BillXAPIUrl, accessToken, BillXMerchantID)
                    Dim isSuccess As Boolean = False
                    Dim ProcessLog As New StringBuilder
                    Dim ErrorMsg As String = String.Empty
                    Try
                        ' ErrorMsg is passed alongside the request. It is added to the log only
                        ' when the upload is judged to have failed.
                        Dim MyDataSend As BillX_POST_Upload_Result = BillXAPIManager1.UploadProductPrice(paramApiUploadNewPriceProduct, ErrorMsg)

                        ' Only success equal to 1 counts as uploaded. Any other value, even
                        ' without an exception, is a failure, and the product stays pending. A
                        ' Nothing result throws on this access and is logged by the general Catch.
                        If MyDataSend.success = 1 Then
                            isSuccess = True
                        End If

                        ' The serialized response is logged after a success too, so the stored
                        ' ProcessLog shows what BillX returned either way.
                        Dim jsonResult1 As String = JsonConvert.SerializeObject(MyDataSend)
                        ProcessLog.AppendLine(jsonResult1)
                    Catch ex As WebException
                        isSuccess = False
                        ProcessLog.AppendLine(ex.Message)
                        Try
                            ' Status and body are logged only when the error response reports a
                            ' positive length, so an unknown length of -1 skips them. With no
                            ' response at all, the null access is swallowed by the empty inner
                            ' Catch, which leaves just the message.
                            If ex.Response.ContentLength > 0 Then
                                ProcessLog.AppendLine(String.Format("Status: {0}", ex.Status.ToString))

                                Dim respStr As String = String.Empty
                                Using stream As StreamReader = New StreamReader(ex.Response.GetResponseStream)
                                    respStr = stream.ReadToEnd()
                                End Using

                                ProcessLog.AppendLine(respStr)
                            End If

                        Catch exIn As Exception
                        End Try

                    Catch ex As Exception
                        isSuccess = False
                        ProcessLog.AppendLine(ex.Message)
                    End Try

                    Dim jsonParam As String = String.Empty
                    Dim IsUploaded As String = "N"
                    Dim IsProcessError As String = "N"
                    Dim ProcessLog1 As String = ""
                    Dim ProcessBy1 As String = ""
                    Dim ProcessDate1 As Date = Now
                    Dim EditBy1 As String = ""
                    Dim EditDate1 As Date = Now

                    ' Both branches keep StockIsOpenPrice as read. They differ in which prices are
                    ' written to the StockPrice columns and in the two flags.
                    If isSuccess Then
                        IsUploaded = "Y"
                        IsProcessError = "N"

                        ' These re-read the prices that were just sent. Example: StockPrice1 is
                        ' 10, CurrentStockPrice1 is 12, and the other four pairs are equal. The
                        ' upload sends 12, StockPrice1 is written as 12, and in AcBillXProductAs
                        ' all five pairs then match.
                        CurrentStockPrice1 = Convert.ToDecimal(dr.Item("CurrentStockPrice1"))
                        CurrentStockPrice2 = Convert.ToDecimal(dr.Item("CurrentStockPrice2"))
                        CurrentStockPrice3 = Convert.ToDecimal(dr.Item("CurrentStockPrice3"))
                        CurrentStockPrice4 = Convert.ToDecimal(dr.Item("CurrentStockPrice4"))
                        CurrentStockPrice5 = Convert.ToDecimal(dr.Item("CurrentStockPrice5"))

                        StockIsOpenPrice = CStr(dr.Item("StockIsOpenPrice"))
                    Else
                        ' ErrorMsg is appended without a newline, directly after the last logged
                        ' text.
                        ProcessLog.Append(ErrorMsg)

                        IsUploaded = "N"
                        IsProcessError = "Y"

                        ' On failure the existing StockPrice values are written back unchanged. In
                        ' the example, StockPrice1 stays 10 against 12, so the difference remains
                        ' for another attempt, and IsProcessError marks the row.
                        CurrentStockPrice1 = Convert.ToDecimal(dr.Item("StockPrice1"))
                        CurrentStockPrice2 = Convert.ToDecimal(dr.Item("StockPrice2"))
                        CurrentStockPrice3 = Convert.ToDecimal(dr.Item("StockPrice3"))
                        CurrentStockPrice4 = Convert.ToDecimal(dr.Item("StockPrice4"))
                        CurrentStockPrice5 = Convert.ToDecimal(dr.Item("StockPrice5"))
                    End If

                    Try
                        ' The request JSON goes last, after blank lines, so an entry reads
                        ' response or error first and then the payload sent. A serialization error
                        ' simply leaves the payload out.
                        jsonParam = JsonConvert.SerializeObject(paramApiUploadNewPriceProduct)
                        ProcessLog.AppendLine()
                        ProcessLog.AppendLine()
                        ProcessLog.AppendLine(jsonParam)
                    Catch ex As Exception
                    End Try

                    ' Only failed uploads are copied into SyncErrorLog. Successful ones are
                    ' recorded just in the table.
                    If Not isSuccess Then
                        SyncErrorLog.AppendLine(ProcessLog.ToString)
                    End If

                    Try
                        ProcessLog1 = ProcessLog.ToString
                        ProcessBy1 = "PROCESS MANAGER"
                        ProcessDate1 = Now
                        EditBy1 = "PROCESS MANAGER"
                        EditDate1 = Now
                        ' The update targets one row by store, company, stock and UOM. It
                        ' increments Stamp on every attempt, whether the upload succeeded or not.
                        Using cmd As New SqlCommand("UPDATE AcBillXProductAs" & _
                                                    " SET StockPrice1 = @StockPrice1, StockPrice2 = @StockPrice2, StockPrice3 = @StockPrice3, StockPrice4 = @StockPrice4, StockPrice5 = @StockPrice5," & _
                                                    " IsUploaded = @IsUploaded, IsProcessError = @IsProcessError," & _
                                                    " ProcessLog = @ProcessLog, ProcessBy = @ProcessBy, ProcessDate = @ProcessDate," & _
                                                    " EditBy = @EditBy, EditDate = @EditDate, StockIsOpenPrice = @StockIsOpenPrice, Stamp = Stamp + 1" & _
                                                    " WHERE AcBillXStoreID = @AcBillXStoreID AND AcCompanyID = @AcCompanyID AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID", sqlConnection)
                            cmd.CommandTimeout = 600
                            cmd.CommandType = CommandType.Text
                            With cmd.Parameters
                                .AddWithValue("AcBillXStoreID", AcBillXStoreID)
                                .AddWithValue("AcCompanyID", AcCompanyID)
                                .AddWithValue("AcStockID", AcStockID)
                                .AddWithValue("AcStockUOMID", AcStockUOMID)

                                .AddWithValue("StockPrice1", CurrentStockPrice1)
                                .AddWithValue("StockPrice2", CurrentStockPrice2)
                                .AddWithValue("StockPrice3", CurrentStockPrice3)
                                .AddWithValue("StockPrice4", CurrentStockPrice4)
                                .AddWithValue("StockPrice5", CurrentStockPrice5)


                                ' IsUploaded and IsProcessError are always opposite here: Y and N
                                ' after a success, N and Y after a failure.
                                .AddWithValue("IsUploaded", IsUploaded)
                                .AddWithValue("IsProcessError", IsProcessError)
                                .AddWithValue("ProcessLog", ProcessLog1)
                                .AddWithValue("ProcessBy", ProcessBy1)
                                .AddWithValue("ProcessDate", ProcessDate1)
                                .AddWithValue("EditBy", EditBy1)
                                .AddWithValue("EditDate", EditDate1)
                                .AddWithValue("StockIsOpenPrice", StockIsOpenPrice)
                            End With
                            ' A failed update is logged with the process log but does not stop the
                            ' loop. That row then keeps its earlier StockPrice values and flags.
                            cmd.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(ex.Message)
                        SyncErrorLog.AppendLine(ProcessLog.ToString)
                    End Try
                Next

            Next

            ' Reached even when some uploads or updates failed, because those are caught per
            ' product. False means an exception escaped, such as a failed query or a NULL price.
            ret = True
        Catch ex As Exception
            ret = False
            ' Like the stock-transfer-as-receive run, this path records the exception message before
            ' returning False.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            sqlConnection.Close()
            ' The label is reset to "-" whether or not the run succeeded. The progress bar keeps
            ' its last position.
            lblProgress.Text = "-"
        End Try

        Return ret
    End Function

End Class

' Uploads product data from the local database and from spreadsheet files to each active Shoppe2Go
' store through GivadoAPIManager, as two independent batch jobs on the SmartSyncManager form. The
' price job reads the stores enabled for price upload and picks product rows whose stored prices
' differ from the current ones. It uploads those rows one at a time and writes each outcome back
' to AcShoppe2GoProductAs, so uploaded rows drop out of the next run. The quantity job scans each
' store's folder for matching spreadsheet files, uploads their rows in fixed-size batches and
' moves finished or malformed files into Processed or Error subfolders. It keeps a checkpoint in
' the embedded client database so a failed file resumes at its failing batch. Both jobs open one
' SQL connection per call, report progress through pbarMaster and lblProgress, and append problems
' to the shared SyncErrorLog instead of throwing them.
Imports DevExpress.XtraRichEdit.Import.Html
Imports DevExpress.XtraRichEdit.Layout
Imports ValbeRo.GivadoAPIManager
Imports ValbeRo.TikTokShopAPIBusinessObject
Imports ValbeRo.TikTokShopAPIManager
Imports Lazop.Api
Imports Lazop.Util
Imports Newtonsoft.Json
Imports Stimulsoft.Report.Styles.StyleHelpers
Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Net
Imports System.Text
Partial Public Class SmartSyncManager



    ''' <summary>
    ''' Returns True when the whole run finished without an unhandled exception, even if individual
    ''' uploads failed; those failures appear only in SyncErrorLog and in each product row's
    ''' IsProcessError and ProcessLog columns. False means the store query or something outside the
    ''' per-item handlers threw, which stops every remaining store.
    ''' </summary>
    Public Function DoProcess_SHOPPE2GO_Upload_New_Price_Products() As Boolean

        Dim lResult As Boolean = False
        Dim lUploadSucceed As Boolean
        ' Collects the response or error text for one upload; it becomes the product's ProcessLog
        ' and, on failure, is also added to SyncErrorLog.
        Dim lErrorMessage As StringBuilder
        Dim lMessage As String = ""
        Dim lRequest As POST_ApiUploadProductPrice_Request
        Dim lShoppe2GoResponse As POST_Upload_Result
        Dim lShoppe2GoUploadApi As GivadoAPIManager
        Dim lJson As String = ""
        Dim lShoppe2GoRequestJson As String = ""
        Dim lIsUploaded As String = "N"
        Dim lIsProcessError As String = "N"
        Dim lProcessLog As String = ""
        Dim lProcessBy As String = ""
        Dim lProcessDate As Date = Now
        Dim lEditBy As String = ""
        Dim lEditDate As DateTime = Now
        Dim lDT As New DataTable
        ' One connection serves both the reads and the per-item UPDATE statements; this works
        ' because each SELECT is fully buffered into a DataTable by Fill before any UPDATE runs on
        ' the same connection.
        Dim lConnSQL As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lConnSQL.Open()
            ' Only stores flagged active and enabled for price upload take part; each row supplies
            ' that store's own API URL, identity token and company ID.
            Dim lSQL As String = "SELECT AcShoppe2GoStoreID, Shoppe2GoAPIUrl, Shoppe2GoIdentity, AcCompanyID " &
                                 "FROM AcShoppe2GoStore " &
                                 "WHERE IsActive = 'Y' " &
                                 "AND IsEnableUploadNewPriceProducts = 'Y'"
            Using lSQLAdapt As New SqlClient.SqlDataAdapter(lSQL, lConnSQL)
                lSQLAdapt.SelectCommand.CommandType = CommandType.Text
                lSQLAdapt.SelectCommand.CommandTimeout = 600
                lSQLAdapt.Fill(lDT)
            End Using

            ' Each store's items are handled to completion before the next store starts; an
            ' exception escaping this loop ends the run for all remaining stores.
            For Each lRow As DataRow In lDT.Rows
                Dim lShoppe2GoStoreID As String = lRow.Item("AcShoppe2GoStoreID").ToString()
                Dim lAcCompanyID As String = lRow.Item("AcCompanyID").ToString()
                Dim lShoppe2GoApiUrl As String = lRow.Item("Shoppe2GoAPIUrl").ToString()
                Dim lShoppe2GoIdentity As String = lRow.Item("Shoppe2GoIdentity").ToString()

                Dim lTDT As New DataTable
                ' Selects the store's products where at least one of the five stored prices
                ' differs from its current price. In SQL a comparison with NULL is not true, so a
                ' row where the only difference involves a NULL is not selected. Rows in category
                ' -99, passed as a parameter below, are excluded.
                Dim lTSQL As String = "SELECT a.AcShoppe2GoStoreID, a.AcStockID, a.AcStockUOMID, a.AcStockUOMDesc, a.StockDescription1, a.CurrentStockPrice1, a.StockPrice1, a.CurrentStockPrice2, a.StockPrice2, " &
                                          "a.CurrentStockPrice3, a.StockPrice3, a.CurrentStockPrice4, a.StockPrice4, a.CurrentStockPrice5, a.StockPrice5, a.AcShoppe2GoCategoryID, a.AcStockColorID, " &
                                          "a.AcStockSizeID, a.StockArticleNo, a.StockIsActive, a.StockBarcode, a.AcStockBrandID, a.AcStockBrandDesc, a.AcStockCategoryID, a.StockNotes " &
                                          "FROM Acvw_AcShoppe2GoProductAs a " &
                                          "WHERE a.AcShoppe2GoStoreID = @AcShoppe2GoStoreID " &
                                          "AND a.AcCompanyID = @AcCompanyID " &
                                          "AND ((a.StockPrice1 <> a.CurrentStockPrice1) OR (a.StockPrice2 <> a.CurrentStockPrice2) OR (a.StockPrice3 <> a.CurrentStockPrice3) OR (a.StockPrice4 <> a.CurrentStockPrice4) OR (a.StockPrice5 <> a.CurrentStockPrice5)) " &
                                          "AND a.AcShoppe2GoCategoryID <> @AcShoppe2GoCategoryID " &
                                          "ORDER BY a.AcStockID, a.AcStockUOMID"
                Using lTSQLAdapt As New SqlClient.SqlDataAdapter(lTSQL, lConnSQL)
                    lTSQLAdapt.SelectCommand.CommandType = CommandType.Text
                    lTSQLAdapt.SelectCommand.CommandTimeout = 600
                    With lTSQLAdapt.SelectCommand.Parameters
                        .AddWithValue("AcShoppe2GoStoreID", lShoppe2GoStoreID)
                        .AddWithValue("AcCompanyID", lAcCompanyID)
                        .AddWithValue("AcShoppe2GoCategoryID", "-99")
                    End With
                    lTSQLAdapt.Fill(lTDT)
                End Using

                Dim lSuccessCount As Integer = 0
                Dim lTotalCount As Integer = lTDT.Rows.Count
                ' The bar is reset for every store and its maximum is that store's candidate
                ' count, so it restarts at zero per store.
                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = lTotalCount
                For Each lTRow As DataRow In lTDT.Rows

                    Dim lAcStockID As String = lTRow.Item("AcStockID").ToString()
                    Dim lAcStockUOMID As String = lTRow.Item("AcStockUOMID").ToString()

                    ' The current prices are what gets uploaded. A NULL one would make
                    ' Convert.ToDecimal throw here, outside the per-item Try, so such an item is
                    ' logged and skipped.
                    If IsDBNull(lTRow.Item("CurrentStockPrice1")) OrElse IsDBNull(lTRow.Item("CurrentStockPrice2")) OrElse IsDBNull(lTRow.Item("CurrentStockPrice3")) OrElse IsDBNull(lTRow.Item("CurrentStockPrice4")) OrElse IsDBNull(lTRow.Item("CurrentStockPrice5")) Then
                        SyncErrorLog.AppendLine($"Stock ID: {lAcStockID} UOM {lAcStockUOMID} skipped: current price is empty.")
                        Continue For
                    End If
                    Dim lStockPrice1 As Decimal = Convert.ToDecimal(lTRow.Item("CurrentStockPrice1"))
                    Dim lStockPrice2 As Decimal = Convert.ToDecimal(lTRow.Item("CurrentStockPrice2"))
                    Dim lStockPrice3 As Decimal = Convert.ToDecimal(lTRow.Item("CurrentStockPrice3"))
                    Dim lStockPrice4 As Decimal = Convert.ToDecimal(lTRow.Item("CurrentStockPrice4"))
                    Dim lStockPrice5 As Decimal = Convert.ToDecimal(lTRow.Item("CurrentStockPrice5"))

                    ' The counter advances for every item reached, including ones whose upload
                    ' later fails; items skipped for an empty current price are not counted, so
                    ' the label can stop below the total.
                    lSuccessCount += 1
                    lblProgress.Text = $"Uploading Stock ID: {lAcStockID} UOM {lAcStockUOMID}...[{lSuccessCount.ToString()}/{lTotalCount.ToString()}]"
                    pbarMaster.Position += 1
                    ' DoEvents lets the form process pending messages so the label and bar repaint
                    ' between items while this loop runs.
                    Application.DoEvents()


                    ' The request carries the current prices, the values the store is meant to
                    ' show after the upload.
                    lRequest = New POST_ApiUploadProductPrice_Request
                    lRequest.AcStockID = lAcStockID
                    lRequest.AcStockUOMID = lAcStockUOMID
                    lRequest.StockPrice1 = lStockPrice1
                    lRequest.StockPrice2 = lStockPrice2
                    lRequest.StockPrice3 = lStockPrice3
                    lRequest.StockPrice4 = lStockPrice4
                    lRequest.StockPrice5 = lStockPrice5

                    Dim lToken As String = lShoppe2GoIdentity
                    ' A new API client is built for each item from the store row's URL and
                    ' identity token.
                    lShoppe2GoUploadApi = New GivadoAPIManager(lShoppe2GoApiUrl, lToken)

                    lUploadSucceed = False
                    lErrorMessage = New StringBuilder
                    lMessage = String.Empty
                    Try
                        ' Only a response whose success field equals 1 counts as uploaded; any
                        ' other value, or any exception, leaves lUploadSucceed False. The response
                        ' is serialized into the log in both cases, so ProcessLog records what the
                        ' service answered.
                        lShoppe2GoResponse = lShoppe2GoUploadApi.UploadProductPrice(lRequest, lMessage)
                        If lShoppe2GoResponse.success = 1 Then lUploadSucceed = True
                        Dim lResponseJson As String = JsonConvert.SerializeObject(lShoppe2GoResponse)
                        lErrorMessage.AppendLine(lResponseJson)
                    Catch ex As System.Net.WebException
                        lUploadSucceed = False
                        lErrorMessage.AppendLine(ex.Message)
                        Try
                            If ex.Response.ContentLength > 0 Then
                                lErrorMessage.AppendLine($"Status: {ex.Status.ToString()}")
                                Dim lExResponseJson As String = String.Empty
                                Using lExResponseReader As New IO.StreamReader(ex.Response.GetResponseStream())
                                    lExResponseJson = lExResponseReader.ReadToEnd()
                                End Using
                                lErrorMessage.AppendLine(lExResponseJson)
                            End If
                        Catch ex2 As Exception
                        End Try
                    Catch ex As Exception
                        lUploadSucceed = False
                        lErrorMessage.AppendLine(ex.Message)
                    End Try

                    ' All per-item outcome values are reset here, so no flag, log or date from the
                    ' previous item carries into this item's UPDATE.
                    lJson = String.Empty
                    lIsUploaded = "N"
                    lIsProcessError = "N"
                    lProcessLog = ""
                    lProcessBy = ""
                    lProcessDate = Now
                    lEditBy = ""
                    lEditDate = Now
                    ' On success the stored prices become the current ones, so the row no longer
                    ' matches the selection query on the next run. Example: StockPrice1 10 with
                    ' CurrentStockPrice1 12 uploads 12 and writes 12 back, after which both sides
                    ' are equal.
                    If lUploadSucceed Then
                        lIsUploaded = "Y"
                        lIsProcessError = "N"
                        lStockPrice1 = Convert.ToDecimal(lTRow.Item("CurrentStockPrice1"))
                        lStockPrice2 = Convert.ToDecimal(lTRow.Item("CurrentStockPrice2"))
                        lStockPrice3 = Convert.ToDecimal(lTRow.Item("CurrentStockPrice3"))
                        lStockPrice4 = Convert.ToDecimal(lTRow.Item("CurrentStockPrice4"))
                        lStockPrice5 = Convert.ToDecimal(lTRow.Item("CurrentStockPrice5"))
                    Else
                        ' On failure the old stored prices are written back unchanged, so the
                        ' difference remains and the item is selected again next run; in the
                        ' example StockPrice1 stays 10. Whatever lMessage holds after the upload
                        ' call is added to the log.
                        lErrorMessage.Append(lMessage)
                        lIsUploaded = "N"
                        lIsProcessError = "Y"
                        If Not IsDBNull(lTRow.Item("StockPrice1")) Then lStockPrice1 = Convert.ToDecimal(lTRow.Item("StockPrice1"))
                        If Not IsDBNull(lTRow.Item("StockPrice2")) Then lStockPrice2 = Convert.ToDecimal(lTRow.Item("StockPrice2"))
                        If Not IsDBNull(lTRow.Item("StockPrice3")) Then lStockPrice3 = Convert.ToDecimal(lTRow.Item("StockPrice3"))
                        If Not IsDBNull(lTRow.Item("StockPrice4")) Then lStockPrice4 = Convert.ToDecimal(lTRow.Item("StockPrice4"))
                        If Not IsDBNull(lTRow.Item("StockPrice5")) Then lStockPrice5 = Convert.ToDecimal(lTRow.Item("StockPrice5"))
                    End If

                    Try
                        ' The request JSON follows two blank lines, so ProcessLog holds the
                        ' response or error text followed by what was sent, for successes as well
                        ' as failures.
                        lJson = JsonConvert.SerializeObject(lRequest)
                        lErrorMessage.AppendLine()
                        lErrorMessage.AppendLine()
                        lErrorMessage.AppendLine(lJson)
                    Catch ex As Exception
                    End Try

                    ' Only failures go into the shared SyncErrorLog; successes are recorded only
                    ' in the product row.
                    If Not lUploadSucceed Then
                        SyncErrorLog.AppendLine(lErrorMessage.ToString())
                    End If

                    Try
                        lProcessLog = lErrorMessage.ToString()
                        lProcessBy = "PROCESS MANAGER"
                        lProcessDate = Now
                        lEditBy = "PROCESS MANAGER"
                        lEditDate = Now
                        ' The row is matched by store, company, stock and UOM; Stamp is
                        ' incremented on every write, whatever the upload outcome.
                        Using lCmd As New SqlClient.SqlCommand("UPDATE AcShoppe2GoProductAs " &
                         "SET StockPrice1 = @StockPrice1, " &
                         "StockPrice2 = @StockPrice2, " &
                         "StockPrice3 = @StockPrice3, " &
                         "StockPrice4 = @StockPrice4, " &
                         "StockPrice5 = @StockPrice5, " &
                         "IsUploaded = @IsUploaded, " &
                         "IsProcessError = @IsProcessError, " &
                         "ProcessLog = @ProcessLog, " &
                         "ProcessBy = @ProcessBy, " &
                         "ProcessDate = @ProcessDate, " &
                         "EditBy = @EditBy, " &
                         "EditDate = @EditDate, " &
                         "Stamp = Stamp + 1 " &
                         "WHERE AcShoppe2GoStoreID = @AcShoppe2GoStoreID " &
                         "AND AcCompanyID = @AcCompanyID " &
                         "AND AcStockID = @AcStockID " &
                         "AND AcStockUOMID = @AcStockUOMID", lConnSQL)
                            lCmd.CommandTimeout = 600
                            lCmd.CommandType = CommandType.Text
                            With lCmd.Parameters
                                .AddWithValue("AcShoppe2GoStoreID", lShoppe2GoStoreID)
                                .AddWithValue("AcCompanyID", lAcCompanyID)
                                .AddWithValue("AcStockID", lAcStockID)
                                .AddWithValue("AcStockUOMID", lAcStockUOMID)
                                ' When the upload failed and the stored price was NULL, the
                                ' variable still holds the current price, so NULL is passed
                                ' explicitly to keep the column NULL; on success the current price
                                ' is always written.
                                .AddWithValue("StockPrice1", If(Not lUploadSucceed AndAlso IsDBNull(lTRow.Item("StockPrice1")), CObj(DBNull.Value), lStockPrice1))
                                .AddWithValue("StockPrice2", If(Not lUploadSucceed AndAlso IsDBNull(lTRow.Item("StockPrice2")), CObj(DBNull.Value), lStockPrice2))
                                .AddWithValue("StockPrice3", If(Not lUploadSucceed AndAlso IsDBNull(lTRow.Item("StockPrice3")), CObj(DBNull.Value), lStockPrice3))
                                .AddWithValue("StockPrice4", If(Not lUploadSucceed AndAlso IsDBNull(lTRow.Item("StockPrice4")), CObj(DBNull.Value), lStockPrice4))
                                .AddWithValue("StockPrice5", If(Not lUploadSucceed AndAlso IsDBNull(lTRow.Item("StockPrice5")), CObj(DBNull.Value), lStockPrice5))
                                .AddWithValue("IsUploaded", lIsUploaded)
                                .AddWithValue("IsProcessError", lIsProcessError)
                                .AddWithValue("ProcessLog", lProcessLog)
                                .AddWithValue("ProcessBy", lProcessBy)
                                .AddWithValue("ProcessDate", lProcessDate)
                                .AddWithValue("EditBy", lEditBy)
                                .AddWithValue("EditDate", lEditDate)
                            End With
                            lCmd.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        ' An UPDATE failure is logged and the loop moves on; the product keeps its
                        ' old stored prices and is selected again next run.
                        SyncErrorLog.AppendLine($"Failed to update Stock ID: {lAcStockID} UOM {lAcStockUOMID}. {ex.Message}")
                    End Try

                Next

            Next

            ' Reached only when every store finished; item-level upload or update failures do not
            ' change the result.
            lResult = True
        Catch ex As Exception
            lResult = False
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' The connection is closed and the label cleared whether the run completed or aborted.
            lConnSQL.Close()
            lblProgress.Text = "-"
        End Try
        Return lResult
    End Function
    ''' <summary>
    ''' Returns True when all stores' folders were scanned without an unhandled exception; failed
    ''' batches are reported through SyncErrorLog, an error log file and the checkpoint, not through
    ''' the result. A missing folder makes Directory.GetFiles throw, which aborts every remaining
    ''' store.
    ''' </summary>
    Public Function DoProcess_SHOPPE2GO_Upload_Products_Quantity_From_Excel() As Boolean
        Dim lResult As Boolean = False
        Dim lUploadSucceed As Boolean
        Dim lErrorMessage As StringBuilder
        Dim lMessage As String = ""
        Dim lRequestList As List(Of POST_ApiUploadProductQuantity_Request)
        Dim lRequest As POST_ApiUploadProductQuantity_Request
        Dim lShoppe2GoResponse As POST_Upload_Result
        Dim lShoppe2GoUploadApi As GivadoAPIManager

        Dim lDT As New DataTable
        Dim lConnSQL As New SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lConnSQL.Open()
            ' A store is left out unless both a folder path and a file name pattern are set;
            ' stores are processed in store ID order.
            Dim lSQL As String = "SELECT AcShoppe2GoStoreID, Shoppe2GoAPIUrl, Shoppe2GoIdentity, AcCompanyID, IsEnableUploadProductQuantityFromExcel, ProductQuantityFileNamePattern, ProductQuantityFilePath " &
                                    "FROM AcShoppe2GoStore " &
                                    "WHERE IsActive = 'Y' " &
                                    "AND IsEnableUploadProductQuantityFromExcel = 'Y' " &
                                    "AND ISNULL(ProductQuantityFileNamePattern,'') <> '' " &
                                    "AND ISNULL(ProductQuantityFilePath,'') <> '' " &
                                    "ORDER BY AcShoppe2GoStoreID"
            Using lSQLAdapt As New SqlClient.SqlDataAdapter(lSQL, lConnSQL)
                lSQLAdapt.SelectCommand.CommandType = CommandType.Text
                lSQLAdapt.SelectCommand.CommandTimeout = 600
                lSQLAdapt.Fill(lDT)
            End Using

            For Each lRow As DataRow In lDT.Rows
                Dim lShoppe2GoStoreID As String = lRow.Item("AcShoppe2GoStoreID").ToString()
                Dim lAcCompanyID As String = lRow.Item("AcCompanyID").ToString()
                Dim lShoppe2GoApiUrl As String = lRow.Item("Shoppe2GoAPIUrl").ToString()
                Dim lShoppe2GoIdentity As String = lRow.Item("Shoppe2GoIdentity").ToString()


                ' One spreadsheet reader is reused for all files of the store;
                ' DatasetForProcessing is read right after each DoImportFile call and only its
                ' first table is used.
                Dim lExcelLib As New SmartExcelLib
                Dim lFilePath As String = lRow.Item("ProductQuantityFilePath").ToString()
                Dim lFileNamePattern As String = lRow.Item("ProductQuantityFileNamePattern").ToString()
                Dim lErrorFolder As String = IO.Path.Combine(lFilePath, "Error")
                Dim lProcessedFolder As String = IO.Path.Combine(lFilePath, "Processed")
                ' Only files directly in the folder that match the pattern are taken, so the Error
                ' and Processed subfolders are never rescanned; sorting gives a fixed processing
                ' order.
                Dim lFiles() As String = Directory.GetFiles(lFilePath, lFileNamePattern, SearchOption.TopDirectoryOnly)
                Array.Sort(lFiles)
                For Each lFile As String In lFiles
                    DoAddLog($"Processing file: {lFile}...")
                    lExcelLib.DoImportFile(lFile, True)
                    Dim lDS As DataSet = lExcelLib.DatasetForProcessing

                    ' All four columns must exist in the first table; if any is absent the file is
                    ' moved to the Error subfolder and none of its rows is uploaded.
                    If lDS.Tables(0).Columns.IndexOf("AcStockID") < 0 _
                    Or lDS.Tables(0).Columns.IndexOf("AcStockUomId") < 0 _
                    Or lDS.Tables(0).Columns.IndexOf("LocationID") < 0 _
                    Or lDS.Tables(0).Columns.IndexOf("AvailableQTY") < 0 Then
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine($"Invalid File Format: {lFile} {vbCrLf}{vbCrLf}Columns must exists for AcStockID; AcStockUomId; LocationID; AvailableQTY")
                        If Not Directory.Exists(lErrorFolder) Then
                            Directory.CreateDirectory(lErrorFolder)
                        End If
                        Try
                            ' The move is a copy with overwrite followed by a delete, so a
                            ' same-named file already in the target folder is replaced; if either
                            ' step fails the error is logged and the file stays in the source
                            ' folder, where the next scan finds it again.
                            File.Copy(lFile, Path.Combine(lErrorFolder, Path.GetFileName(lFile)), True)
                            File.Delete(lFile)
                        Catch ex2 As Exception
                            SyncErrorLog.AppendLine($"Failed to move file to {lErrorFolder}. {ex2.Message}")
                        End Try
                        Continue For
                    End If

                    ' Turns False at the first failed batch and then decides both that row reading
                    ' stops and that the file is kept with an error checkpoint instead of being
                    ' moved to Processed.
                    Dim lAllResponseShoppe2Go As Boolean = True

                    lRequestList = New List(Of POST_ApiUploadProductQuantity_Request)

                    ' The checkpoint row lives in the embedded client database under this
                    ' connection's ID and is reread for each file, so a checkpoint saved for an
                    ' earlier file in the same run is seen. It holds the last file handled,
                    ' whether it ended in error, the batch it failed at and the batch size.
                    Dim lCheckPointDRow As DataRow = SmartClientEmbeddedDB.Instance().GetDataRow_TableDBConnection(FAcDBConnection.AcDBConnectionID)
                    Dim lCP_Shoppe2GoUploadProductQuantityFileName As String = lCheckPointDRow.Item("Shoppe2GoUploadProductQuantityFileName").ToString()
                    Dim lCP_Shoppe2GoUploadProductQuantityIsError As Boolean = lCheckPointDRow.Item("Shoppe2GoUploadProductQuantityIsError").ToString().Equals("Y")
                    Dim lCP_Shoppe2GoUploadProductQuantityErrorAtBatchNo As Integer = Convert.ToInt32(lCheckPointDRow.Item("Shoppe2GoUploadProductQuantityErrorAtBatchNo"))
                    Dim lRecPerBatch As Integer = Convert.ToInt32(lCheckPointDRow.Item("Shoppe2GoUploadProductQuantityRecordPerBatch"))

                    ' lCounter is the 1-based position among rows that passed the quantity check;
                    ' a batch is sent each time it reaches a multiple of lRecPerBatch.
                    Dim lCounter As Integer = 1
                    Dim lTotalRecords As Integer = 0
                    Dim lTotalBatch As Integer = 1
                    Dim lCurrentBatch As Integer = 1
                    If lDS.Tables(0).Rows.Count > 0 Then
                        lTotalRecords = lDS.Tables(0).Rows.Count
                        ' Total batches is the row count divided by the batch size, rounded up:
                        ' 250 rows at 100 per batch give Ceiling(2.5) = 3. An empty sheet keeps
                        ' the initial value of one, so the bar still has a maximum.
                        lTotalBatch = Convert.ToInt32(Math.Ceiling(Decimal.Divide(lTotalRecords, lRecPerBatch)))
                    End If
                    pbarMaster.Properties.Maximum = lTotalBatch
                    pbarMaster.Position = 0
                    For Each lEDRow As DataRow In lDS.Tables(0).Rows
                        ' A row with a blank or non-numeric AvailableQTY is reported and skipped.
                        If Not IsNumeric(lEDRow.Item("AvailableQTY")) Then
                            SyncErrorLog.AppendLine($"File: {lFile}, Stock ID: {lEDRow.Item("AcStockID")}, Error: Invalid AvailableQTY value")
                            Continue For
                        End If
                        lRequest = New POST_ApiUploadProductQuantity_Request
                        lRequest.AcStockID = lEDRow.Item("AcStockID").ToString()
                        lRequest.AcStockUOMID = lEDRow.Item("AcStockUOMID").ToString()
                        lRequest.AcLocationID = lEDRow.Item("LocationID").ToString()
                        lRequest.StockQuantity = Convert.ToDecimal(lEDRow.Item("AvailableQTY"))

                        lblProgress.Text = $"Processing records {lCounter.ToString()} / {lTotalRecords.ToString()}..."
                        Application.DoEvents()
                        lRequestList.Add(lRequest)

                        ' With 250 valid rows and 100 per batch, batches go out at counters 100
                        ' and 200; the last 50 rows stay in lRequestList and are sent after the
                        ' loop.
                        If lCounter Mod lRecPerBatch = 0 Then
                            pbarMaster.Position += 1
                            lblProgress.Text = $"Uploading batch {lCurrentBatch.ToString()} / {lTotalBatch.ToString()}..."
                            DoAddLog($"Uploading batch {lCurrentBatch.ToString()} / {lTotalBatch.ToString()}...")
                            Application.DoEvents()

                            Dim lToken As String = lShoppe2GoIdentity
                            lShoppe2GoUploadApi = New GivadoAPIManager(lShoppe2GoApiUrl, lToken)
                            lUploadSucceed = False
                            lErrorMessage = New StringBuilder
                            lMessage = String.Empty
                            Try
                                lErrorMessage.AppendLine($"File: {lFile}")
                                lErrorMessage.AppendLine($"Records per batch: {lRecPerBatch.ToString()}")
                                ' Resume rule: when this file is the checkpointed file and that
                                ' file ended in error, batches numbered below the saved batch are
                                ' counted as uploaded without being sent, and the saved batch and
                                ' every later one are sent again. Both conditions must hold, so a
                                ' clean checkpoint or a different full path sends every batch.
                                If lCP_Shoppe2GoUploadProductQuantityFileName = lFile And lCP_Shoppe2GoUploadProductQuantityIsError Then
                                    If lCurrentBatch < lCP_Shoppe2GoUploadProductQuantityErrorAtBatchNo Then
                                        DoAddLog($"Skipping processed batch {lCurrentBatch.ToString()} / {lTotalBatch.ToString()}...")
                                        Application.DoEvents()
                                        lUploadSucceed = True
                                    Else
                                        Application.DoEvents()
                                        lShoppe2GoResponse = lShoppe2GoUploadApi.UploadProductQuantity(lRequestList, lMessage)
                                        If lShoppe2GoResponse.success = 1 Then lUploadSucceed = True
                                        Dim lResponseJson As String = JsonConvert.SerializeObject(lShoppe2GoResponse)
                                        lErrorMessage.AppendLine(lResponseJson)
                                    End If
                                Else
                                    ' Normal path: the accumulated batch is sent in one call and
                                    ' counts as uploaded only when success equals 1.
                                    lShoppe2GoResponse = lShoppe2GoUploadApi.UploadProductQuantity(lRequestList, lMessage)
                                    If lShoppe2GoResponse.success = 1 Then lUploadSucceed = True
                                    Dim lResponseJson As String = JsonConvert.SerializeObject(lShoppe2GoResponse)
                                    lErrorMessage.AppendLine(lResponseJson)
                                End If

                            Catch ex As System.Net.WebException
                                lUploadSucceed = False
                                lErrorMessage.AppendLine(ex.Message)
                                Try
                                    If ex.Response.ContentLength > 0 Then
                                        lErrorMessage.AppendLine($"Status: {ex.Status.ToString()}")
                                        Dim lExResponseJson As String = String.Empty
                                        Using lExResponseReader As New IO.StreamReader(ex.Response.GetResponseStream())
                                            lExResponseJson = lExResponseReader.ReadToEnd()
                                        End Using
                                        lErrorMessage.AppendLine(lExResponseJson)
                                    End If
                                Catch ex2 As Exception
                                End Try
                            Catch ex As Exception
                                lUploadSucceed = False
                                lErrorMessage.AppendLine(ex.Message)
                            End Try

                            ' A failed batch marks the whole file as failed and goes into
                            ' SyncErrorLog with the file name, the batch size and the service
                            ' reply.
                            If Not lUploadSucceed Then
                                lAllResponseShoppe2Go = False
                                SyncErrorLog.AppendLine(lErrorMessage.ToString())
                            End If

                            ' The list is emptied after every attempt, successful or not, so each
                            ' batch holds only its own rows.
                            lRequestList.Clear()
                            ' lCurrentBatch advances only on success, so after a failure it still
                            ' holds the failing batch number that the checkpoint records. Example:
                            ' if batch 2 of 3 fails, 2 is saved; next run batch 1 is skipped and
                            ' batches 2 and 3 are sent.
                            If lUploadSucceed Then lCurrentBatch += 1
                        End If

                        lCounter += 1
                        ' After the first failed batch no further rows are read, so later batches
                        ' are not tried in this run.
                        If Not lAllResponseShoppe2Go Then Exit For
                    Next

                    ' Sends the partial last batch when rows are left over and no earlier batch
                    ' failed; it uses the same resume rule as the full batches.
                    If lRequestList.Count > 0 And lAllResponseShoppe2Go Then
                        pbarMaster.Position += 1
                        lblProgress.Text = $"Uploading batch {lCurrentBatch.ToString()} / {lTotalBatch.ToString()}..."
                        DoAddLog($"Uploading batch {lCurrentBatch.ToString()} / {lTotalBatch.ToString()}...")
                        Application.DoEvents()

                        Dim lToken As String = lShoppe2GoIdentity
                        lShoppe2GoUploadApi = New GivadoAPIManager(lShoppe2GoApiUrl, lToken)
                        lUploadSucceed = False
                        lErrorMessage = New StringBuilder
                        lMessage = String.Empty
                        Try
                            lErrorMessage.AppendLine($"File: {lFile}")
                            lErrorMessage.AppendLine($"Records per batch: {lRecPerBatch.ToString()}")
                            lErrorMessage.AppendLine($"Uploading batch {lCurrentBatch.ToString()} / {lTotalBatch.ToString()}...")
                            If lCP_Shoppe2GoUploadProductQuantityFileName = lFile And lCP_Shoppe2GoUploadProductQuantityIsError Then
                                If lCurrentBatch < lCP_Shoppe2GoUploadProductQuantityErrorAtBatchNo Then
                                    DoAddLog($"Skipping processed batch {lCurrentBatch.ToString()} / {lTotalBatch.ToString()}...")
                                    Application.DoEvents()
                                    lUploadSucceed = True
                                Else
                                    Application.DoEvents()
                                    lShoppe2GoResponse = lShoppe2GoUploadApi.UploadProductQuantity(lRequestList, lMessage)
                                    If lShoppe2GoResponse.success = 1 Then lUploadSucceed = True
                                    Dim lResponseJson As String = JsonConvert.SerializeObject(lShoppe2GoResponse)
                                    lErrorMessage.AppendLine(lResponseJson)
                                End If
                            Else
                                lShoppe2GoResponse = lShoppe2GoUploadApi.UploadProductQuantity(lRequestList, lMessage)
                                If lShoppe2GoResponse.success = 1 Then lUploadSucceed = True
                                Dim lResponseJson As String = JsonConvert.SerializeObject(lShoppe2GoResponse)
                                lErrorMessage.AppendLine(lResponseJson)
                            End If

                        Catch ex As System.Net.WebException
                            lUploadSucceed = False
                            lErrorMessage.AppendLine(ex.Message)
                            Try
                                If ex.Response.ContentLength > 0 Then
                                    lErrorMessage.AppendLine($"Status: {ex.Status.ToString()}")
                                    Dim lExResponseJson As String = String.Empty
                                    Using lExResponseReader As New IO.StreamReader(ex.Response.GetResponseStream())
                                        lExResponseJson = lExResponseReader.ReadToEnd()
                                    End Using
                                    lErrorMessage.AppendLine(lExResponseJson)
                                End If
                            Catch ex2 As Exception
                            End Try
                        Catch ex As Exception
                            lUploadSucceed = False
                            lErrorMessage.AppendLine(ex.Message)
                        End Try

                        If Not lUploadSucceed Then
                            lAllResponseShoppe2Go = False
                            SyncErrorLog.AppendLine(lErrorMessage.ToString())
                        End If

                    End If

                    ' A fully uploaded file is moved to Processed and the checkpoint is marked
                    ' clean for it, with the batch number reset to 0.
                    If lAllResponseShoppe2Go Then
                        If Not Directory.Exists(lProcessedFolder) Then
                            Directory.CreateDirectory(lProcessedFolder)
                        End If
                        Try
                            File.Copy(lFile, Path.Combine(lProcessedFolder, Path.GetFileName(lFile)), True)
                            File.Delete(lFile)
                        Catch ex2 As Exception
                            SyncErrorLog.AppendLine($"Failed to move file to {lProcessedFolder}. {ex2.Message}")
                        End Try

                        ' The checkpoint is cleared after the move. If the move failed, the file
                        ' is read again from batch 1 on the next run.
                        Try
                            Dim lCheckPointDR As DataRow = SmartClientEmbeddedDB.Instance().GetDataRow_TableDBConnection(FAcDBConnection.AcDBConnectionID)
                            lCheckPointDR.Item("Shoppe2GoUploadProductQuantityFileName") = lFile
                            lCheckPointDR.Item("Shoppe2GoUploadProductQuantityIsError") = "N"
                            lCheckPointDR.Item("Shoppe2GoUploadProductQuantityErrorAtBatchNo") = 0
                            SmartClientEmbeddedDB.Instance().DoSaveXML()
                        Catch ex As Exception
                            SyncErrorLog.AppendLine(ex.Message)
                        End Try
                    Else

                        Try
                            ' On failure the file stays in its folder for the next run. The whole
                            ' SyncErrorLog collected so far, not only this file's part, is written
                            ' to a time-stamped text file beside it, and the checkpoint records
                            ' this file and its failing batch. Both steps share one Try, so if the
                            ' log file cannot be written the checkpoint is not saved either.
                            File.WriteAllText(Path.Combine(lFilePath, $"Upload_Error_Log_{Now.ToString("yyyyMMddHHmmss")}.txt"), SyncErrorLog.ToString())

                            Dim lCheckPointDR As DataRow = SmartClientEmbeddedDB.Instance().GetDataRow_TableDBConnection(FAcDBConnection.AcDBConnectionID)
                            lCheckPointDR.Item("Shoppe2GoUploadProductQuantityFileName") = lFile
                            lCheckPointDR.Item("Shoppe2GoUploadProductQuantityIsError") = "Y"
                            lCheckPointDR.Item("Shoppe2GoUploadProductQuantityErrorAtBatchNo") = lCurrentBatch
                            SmartClientEmbeddedDB.Instance().DoSaveXML()
                        Catch ex As Exception
                            SyncErrorLog.AppendLine(ex.Message)
                        End Try

                    End If

                Next

            Next

            ' Reached only when every store's folder was scanned; failed batches or files do not
            ' change the result.
            lResult = True
        Catch ex As Exception
            lResult = False
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' The connection is closed and the label cleared whether the run completed or aborted.
            lConnSQL.Close()
            lblProgress.Text = "-"
        End Try
        Return lResult
    End Function

End Class

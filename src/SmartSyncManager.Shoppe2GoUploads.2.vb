' Two upload jobs send Shoppe2Go store data through GivadoAPIManager, driven by store rows read
' from AcShoppe2GoStore over one SQL connection per call. The price job selects stock and UOM rows
' whose stored prices differ from current prices. It uploads each row on its own and writes the
' outcome, log and agreed prices back to AcShoppe2GoProductAs. The quantity job reads Excel files
' from a per-store folder and uploads them in batches of a configured size. It moves each file to
' a Processed or Error subfolder and keeps resume state in SmartClientEmbeddedDB so a failed file
' restarts at its failed batch. Both jobs report through pbarMaster, lblProgress and SyncErrorLog,
' so the two controls must be set before either method is called.
Imports DevExpress.DirectX.Common.Direct2D
Imports DevExpress.Utils.Svg.CommonSvgImages
Imports DevExpress.Utils.VisualEffects
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraRichEdit.Parser
Imports DevExpress.XtraSpreadsheet.Model
Imports DevExpress.XtraSpreadsheet.Services.Implementation
Imports FlexCel.Core
Imports FlexCel.Report
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Stimulsoft.Report.Components.TextFormats
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Windows.Documents
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Progress bar shared by both jobs: the price job steps it once per attempted stock row and
    ''' resets it for each store, and the quantity job steps it once per uploaded batch and resets
    ''' it for each file.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Status label showing the current item or batch; both jobs set it to "-" in their Finally
    ''' block, so it must not be Nothing even when no store qualifies.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' Returns True once every qualifying store has been walked, even if single items failed to
    ''' upload or to save; those failures only reach SyncErrorLog and the row's ProcessLog. Only an
    ''' exception outside the per-item Try blocks gives False.
    ''' </summary>
    Public Function DoProcess_SHOPPE2GO_Upload_New_Price_Products() As Boolean
        Dim mResult As Boolean = False

        Dim dtStoreList As New DataTable
        ' One connection serves the store query, every per-store stock query and every per-item
        ' UPDATE, so it stays open for the whole run and is closed only in Finally.
        Dim ConSintro As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            ConSintro.Open()

            Dim SqlStoreList As String
            SqlStoreList =
                "SELECT AcShoppe2GoStoreID, Shoppe2GoAPIUrl, Shoppe2GoIdentity, " &
                "AcCompanyID " &
                "FROM AcShoppe2GoStore " &
                "WHERE IsActive = 'Y' " &
                "AND IsEnableUploadNewPriceProducts = 'Y'"
            Using SqlDA As New SqlDataAdapter(SqlStoreList, ConSintro)
                With SqlDA
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.CommandTimeout = 600
                    .Fill(dtStoreList)

                End With
            End Using

            ' The store row's API URL and identity are used for every upload of that store; the
            ' identity is passed as the access token.
            For Each drStoreInfo As DataRow In dtStoreList.Rows

                Dim Shoppe2goID As String = drStoreInfo("AcShoppe2GoStoreID").ToString
                Dim AcCompanyID As String = drStoreInfo("AcCompanyID").ToString

                Dim AcShoppe2GoAPIUrl As String = drStoreInfo("Shoppe2GoAPIUrl").ToString
                Dim AcShoppe2GoIdentity As String = drStoreInfo("Shoppe2GoIdentity").ToString

                Dim dtStockList As New DataTable

                Dim SqlStockList As String
                ' A row qualifies when any of its five stored prices differs from the matching
                ' current price. Under default ANSI_NULLS, a pair where either side is NULL does
                ' not count as different. Rows of the category given by the parameter are left
                ' out, and the ORDER BY fixes the upload order to stock ID, then UOM.
                SqlStockList =
                    "SELECT a.AcShoppe2GoStoreID, a.AcStockID, a.AcStockUOMID, a.AcStockUOMDesc, a.StockDescription1, " &
                        "a.CurrentStockPrice1, a.StockPrice1, " &
                        "a.CurrentStockPrice2, a.StockPrice2, " &
                        "a.CurrentStockPrice3, a.StockPrice3, " &
                        "a.CurrentStockPrice4, a.StockPrice4, " &
                        "a.CurrentStockPrice5, a.StockPrice5, " &
                        "a.AcShoppe2GoCategoryID, " &
                        "a.AcStockColorID, a.AcStockSizeID, " &
                        "a.StockArticleNo, a.StockIsActive, " &
                        "a.StockBarcode, a.AcStockBrandID, a.AcStockBrandDesc, a.AcStockCategoryID, " &
                        "a.StockNotes " &
                        "FROM Acvw_AcShoppe2GoProductAs a " &
                        "WHERE a.AcShoppe2GoStoreID = @AcShoppe2GoStoreID " &
                        "AND a.AcCompanyID = @AcCompanyID " &
                        "AND ((a.StockPrice1 <> a.CurrentStockPrice1) OR " &
                        "(a.StockPrice2 <> a.CurrentStockPrice2) OR " &
                        "(a.StockPrice3 <> a.CurrentStockPrice3) OR " &
                        "(a.StockPrice4 <> a.CurrentStockPrice4) OR " &
                        "(a.StockPrice5 <> a.CurrentStockPrice5)) " &
                        "AND a.AcShoppe2GoCategoryID <> @AcShoppe2GoCategoryID " &
                        "ORDER BY a.AcStockID, a.AcStockUOMID"
                Using SqlDA As New SqlDataAdapter(SqlStockList, ConSintro)
                    With SqlDA
                        .SelectCommand.CommandType = CommandType.Text
                        .SelectCommand.CommandTimeout = 600
                        With .SelectCommand.Parameters
                            .AddWithValue("AcShoppe2GoStoreID", Shoppe2goID)
                            .AddWithValue("AcCompanyID", AcCompanyID)
                            ' The excluded category is passed as the string "-99", matching the <>
                            ' comparison in the query.
                            .AddWithValue("AcShoppe2GoCategoryID", "-99")
                        End With
                        .Fill(dtStockList)
                    End With
                End Using

                Dim iCurStock As Integer = 0
                Dim iTotalStock As Integer = dtStockList.Rows.Count

                ' The bar is rebuilt per store with Maximum equal to that store's row count; rows
                ' skipped for a NULL current price do not step it.
                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = iTotalStock

                For Each drStkInfo As DataRow In dtStockList.Rows

                    Dim AcStockID As String = drStkInfo("AcStockID").ToString
                    Dim AcStockUOMID As String = drStkInfo("AcStockUOMID").ToString

                    ' A NULL current price would make Convert.ToDecimal throw here, outside the
                    ' per-item Try, so such an item is logged and skipped.
                    If IsDBNull(drStkInfo("CurrentStockPrice1")) OrElse IsDBNull(drStkInfo("CurrentStockPrice2")) OrElse IsDBNull(drStkInfo("CurrentStockPrice3")) OrElse IsDBNull(drStkInfo("CurrentStockPrice4")) OrElse IsDBNull(drStkInfo("CurrentStockPrice5")) Then
                        SyncErrorLog.AppendLine(String.Format("Stock ID: {0} UOM {1} skipped: current price is empty.", AcStockID, AcStockUOMID))
                        Continue For
                    End If
                    ' These current prices are what gets sent; the stored StockPrice columns are
                    ' only used below to restore values when the upload fails.
                    Dim StockPrice1 As Decimal = Convert.ToDecimal(drStkInfo("CurrentStockPrice1"))
                    Dim StockPrice2 As Decimal = Convert.ToDecimal(drStkInfo("CurrentStockPrice2"))
                    Dim StockPrice3 As Decimal = Convert.ToDecimal(drStkInfo("CurrentStockPrice3"))
                    Dim StockPrice4 As Decimal = Convert.ToDecimal(drStkInfo("CurrentStockPrice4"))
                    Dim StockPrice5 As Decimal = Convert.ToDecimal(drStkInfo("CurrentStockPrice5"))

                    ' The counter moves only after the NULL check, so skipped rows are not
                    ' counted: with 10 rows of which 2 are skipped, the last label reads [8/10].
                    iCurStock += 1
                    lblProgress.Text = String.Format("Uploading Stock ID: {0} UOM {1}...[{2}/{3}]",
                                                      AcStockID, AcStockUOMID, iCurStock.ToString, iTotalStock.ToString)

                    pbarMaster.Position += 1
                    ' DoEvents processes pending window messages so the label and bar repaint
                    ' between the blocking API calls.
                    System.Windows.Forms.Application.DoEvents()

                    Dim pr As New POST_ApiUploadProductPrice_Request
                    pr.AcStockID = AcStockID
                    pr.AcStockUOMID = AcStockUOMID
                    pr.StockPrice1 = StockPrice1
                    pr.StockPrice2 = StockPrice2
                    pr.StockPrice3 = StockPrice3
                    pr.StockPrice4 = StockPrice4
                    pr.StockPrice5 = StockPrice5


                    Dim strAccessToken As String = AcShoppe2GoIdentity

                    ' A new API manager is built for each item from the store's URL and identity.
                    Dim GivadoAPIManager As New GivadoAPIManager(AcShoppe2GoAPIUrl, strAccessToken)

                    ' IsSuccess stays False unless the API result reports success = 1; every other
                    ' outcome, including an exception, leads to the failure branch below.
                    Dim IsSuccess As Boolean = False
                    Dim LogBuilder As New System.Text.StringBuilder

                    Dim ErrStr As String = String.Empty

                    Try

                        ' If the call fills ErrStr, that text is appended to the row's log only
                        ' when the upload is judged a failure.
                        Dim upResult As POST_Upload_Result = GivadoAPIManager.UploadProductPrice(pr, ErrStr)

                        ' Any success value other than 1 counts as failure. A Nothing result makes
                        ' this access throw, and the general Catch below logs the message.
                        If upResult.success = 1 Then
                            IsSuccess = True
                        End If

                        ' The whole response is serialized so it can be stored in ProcessLog for
                        ' the row.
                        Dim LogStr As String = Newtonsoft.Json.JsonConvert.SerializeObject(upResult)
                        LogBuilder.AppendLine(LogStr)

                    Catch ex As Net.WebException

                        IsSuccess = False

                        ' For a WebException, the message is logged first. The status and server
                        ' body are added only when a response with content exists. When Response
                        ' is Nothing, the resulting exception is swallowed by the inner Try,
                        ' leaving just the message.
                        LogBuilder.AppendLine(ex.Message)
                        Try
                            If ex.Response.ContentLength > 0 Then
                                LogBuilder.AppendLine(String.Format("Status: {0}", ex.Status.ToString))
                                Dim RespStr As String = String.Empty
                                Using sr As StreamReader = New StreamReader(ex.Response.GetResponseStream())
                                    RespStr = sr.ReadToEnd()
                                End Using
                                LogBuilder.AppendLine(RespStr)
                            End If
                        Catch ex2 As Exception

                        End Try

                    Catch ex As Exception
                        IsSuccess = False
                        LogBuilder.AppendLine(ex.Message)
                    End Try
                    Dim JsonPayload As String = String.Empty

                    ' Defaults only; every one of these is overwritten before the UPDATE runs.
                    Dim IsUploaded As String = "N"
                    Dim IsProcessError As String = "N"
                    Dim ProcessLog As String = ""
                    Dim ProcessBy As String = ""
                    Dim ProcessDate As DateTime = Now
                    Dim EditBy As String = ""
                    Dim EditDate As DateTime = Now

                    ' On success, the stored prices take the current values, so the row no longer
                    ' passes the price-difference filter. On failure, they are put back to their
                    ' old values, so the row is selected and retried next run. Example: stored 10
                    ' and current 12 writes 12 on success and 10 on failure.
                    If IsSuccess Then
                        IsUploaded = "Y"

                        IsProcessError = "N"
                        StockPrice1 = Convert.ToDecimal(drStkInfo("CurrentStockPrice1"))
                        StockPrice2 = Convert.ToDecimal(drStkInfo("CurrentStockPrice2"))
                        StockPrice3 = Convert.ToDecimal(drStkInfo("CurrentStockPrice3"))
                        StockPrice4 = Convert.ToDecimal(drStkInfo("CurrentStockPrice4"))
                        StockPrice5 = Convert.ToDecimal(drStkInfo("CurrentStockPrice5"))

                    Else
                        LogBuilder.Append(ErrStr)
                        IsUploaded = "N"

                        IsProcessError = "Y"

                        ' When an old price is NULL the variable keeps the current value, but the
                        ' parameter code below sends DBNull for that case, so NULL stays NULL.
                        If Not IsDBNull(drStkInfo("StockPrice1")) Then StockPrice1 = Convert.ToDecimal(drStkInfo("StockPrice1"))
                        If Not IsDBNull(drStkInfo("StockPrice2")) Then StockPrice2 = Convert.ToDecimal(drStkInfo("StockPrice2"))
                        If Not IsDBNull(drStkInfo("StockPrice3")) Then StockPrice3 = Convert.ToDecimal(drStkInfo("StockPrice3"))
                        If Not IsDBNull(drStkInfo("StockPrice4")) Then StockPrice4 = Convert.ToDecimal(drStkInfo("StockPrice4"))
                        If Not IsDBNull(drStkInfo("StockPrice5")) Then StockPrice5 = Convert.ToDecimal(drStkInfo("StockPrice5"))

                    End If

                    ' The request JSON is appended after the response or error text, separated by
                    ' two blank lines; a serialization failure is ignored so the UPDATE still
                    ' runs.
                    Try
                        JsonPayload = Newtonsoft.Json.JsonConvert.SerializeObject(pr)

                        LogBuilder.AppendLine()
                        LogBuilder.AppendLine()
                        LogBuilder.AppendLine(JsonPayload)
                    Catch ex As Exception

                    End Try
                    ' Only failed items are copied into SyncErrorLog; successful ones are recorded
                    ' in their row's ProcessLog alone.
                    If Not IsSuccess Then
                        SyncErrorLog.AppendLine(LogBuilder.ToString)
                    End If
                    Try

                        ProcessLog = LogBuilder.ToString
                        ProcessBy = "PROCESS MANAGER"
                        ProcessDate = Now
                        EditBy = "PROCESS MANAGER"
                        EditDate = Now

                        Dim sSQL As String
                        ' The key is store, company, stock and UOM, the same values that selected
                        ' the row from the view, and Stamp is bumped on every write whether the
                        ' upload worked or not.
                        sSQL =
                            "UPDATE AcShoppe2GoProductAs SET " &
                            "StockPrice1 = @StockPrice1, " &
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
                            "AND AcStockUOMID = @AcStockUOMID"
                        Using SqlC As New SqlCommand(sSQL, ConSintro)
                            With SqlC
                                .CommandTimeout = 600
                                .CommandType = CommandType.Text

                                With .Parameters
                                    .AddWithValue("AcShoppe2GoStoreID", Shoppe2goID)
                                    .AddWithValue("AcCompanyID", AcCompanyID)
                                    .AddWithValue("AcStockID", AcStockID)
                                    .AddWithValue("AcStockUOMID", AcStockUOMID)
                                    ' The If needs CObj so both branches share the type Object;
                                    ' DBNull is sent only for a failed upload whose old price was
                                    ' NULL, and every other case sends the decimal.
                                    .AddWithValue("StockPrice1", If(Not IsSuccess AndAlso IsDBNull(drStkInfo("StockPrice1")), CObj(DBNull.Value), StockPrice1))
                                    .AddWithValue("StockPrice2", If(Not IsSuccess AndAlso IsDBNull(drStkInfo("StockPrice2")), CObj(DBNull.Value), StockPrice2))
                                    .AddWithValue("StockPrice3", If(Not IsSuccess AndAlso IsDBNull(drStkInfo("StockPrice3")), CObj(DBNull.Value), StockPrice3))
                                    .AddWithValue("StockPrice4", If(Not IsSuccess AndAlso IsDBNull(drStkInfo("StockPrice4")), CObj(DBNull.Value), StockPrice4))
                                    .AddWithValue("StockPrice5", If(Not IsSuccess AndAlso IsDBNull(drStkInfo("StockPrice5")), CObj(DBNull.Value), StockPrice5))
                                    .AddWithValue("IsUploaded", IsUploaded)
                                    .AddWithValue("IsProcessError", IsProcessError)
                                    .AddWithValue("ProcessLog", ProcessLog)
                                    .AddWithValue("ProcessBy", ProcessBy)
                                    .AddWithValue("ProcessDate", ProcessDate)
                                    .AddWithValue("EditBy", EditBy)
                                    .AddWithValue("EditDate", EditDate)
                                End With

                                .ExecuteNonQuery()

                            End With
                        End Using

                    Catch ex As Exception
                        ' A failed UPDATE is logged and the loop moves on. After a successful
                        ' upload, this leaves the stored prices unchanged, so the same item is
                        ' uploaded again on the next run.
                        SyncErrorLog.AppendLine(String.Format("Failed to update Stock ID: {0} UOM {1}. {2}", AcStockID, AcStockUOMID, ex.Message))
                    End Try

                Next

            Next

            ' Reached after all stores, whatever the outcome of single items.
            mResult = True

        Catch ex As Exception
            ' An exception here, such as a failed connection or store or stock query, stops all
            ' remaining stores.
            mResult = False
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Close runs whether the loop finished or not, and the label is reset so no stale item
            ' text remains.
            ConSintro.Close()
            lblProgress.Text = "-"
        End Try

        Return mResult
    End Function

    ''' <summary>
    ''' Returns True once every qualifying store and file has been walked, even when files failed; a
    ''' failed file is left in its folder and recorded for resume. Only an exception escaping to the
    ''' outer Try gives False, and that ends all remaining stores.
    ''' </summary>
    Public Function DoProcess_SHOPPE2GO_Upload_Products_Quantity_From_Excel() As Boolean
        Dim mResult As Boolean = False

        Dim dtStoreList As New DataTable
        Dim ConSintro As New SqlConnection(FAcDBConnection.DBConnectionString)

        Try

            ConSintro.Open()

            Dim SqlStoreList As String
            ' A store qualifies only when it is active and enabled for this job, and both the file
            ' pattern and the folder path are non-empty.
            SqlStoreList =
                "SELECT AcShoppe2GoStoreID, Shoppe2GoAPIUrl, Shoppe2GoIdentity, " &
                "AcCompanyID, " &
                "IsEnableUploadProductQuantityFromExcel, ProductQuantityFileNamePattern, ProductQuantityFilePath " &
                "FROM AcShoppe2GoStore " &
                "WHERE IsActive = 'Y' " &
                "AND IsEnableUploadProductQuantityFromExcel = 'Y' " &
                "AND ISNULL(ProductQuantityFileNamePattern,'') <> '' " &
                "AND ISNULL(ProductQuantityFilePath,'') <> '' " &
                "ORDER BY AcShoppe2GoStoreID"
            Using SqlDA As New SqlDataAdapter(SqlStoreList, ConSintro)
                With SqlDA
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.CommandTimeout = 600
                    .Fill(dtStoreList)

                End With
            End Using

            For Each drStoreInfo As DataRow In dtStoreList.Rows

                Dim Shoppe2goID As String = drStoreInfo("AcShoppe2GoStoreID").ToString
                Dim AcCompanyID As String = drStoreInfo("AcCompanyID").ToString

                Dim AcShoppe2GoAPIUrl As String = drStoreInfo("Shoppe2GoAPIUrl").ToString
                Dim AcShoppe2GoIdentity As String = drStoreInfo("Shoppe2GoIdentity").ToString

                'LOAD FROM EXCEL FILE
                Dim FExcelMgr As New SmartExcelLib

                Dim ProductQuantityFilePath As String = drStoreInfo("ProductQuantityFilePath").ToString
                Dim ProductQuantityFileNamePattern As String = drStoreInfo("ProductQuantityFileNamePattern").ToString

                ' Invalid files go to the Error subfolder and fully uploaded files go to the
                ' Processed subfolder; both are created on first use.
                Dim ErrPath As String = Path.Combine(ProductQuantityFilePath, "Error")
                Dim ArchivePath As String = Path.Combine(ProductQuantityFilePath, "Processed")

                ' Only the top folder is searched, and the names are sorted so files go in name
                ' order. fileName holds the full path, which is also what the resume state stores.
                ' A missing folder throws to the outer Catch and ends the run.
                Dim FileArr() As String = System.IO.Directory.GetFiles(ProductQuantityFilePath, ProductQuantityFileNamePattern, System.IO.SearchOption.TopDirectoryOnly)
                Array.Sort(FileArr)
                For Each fileName In FileArr

                    DoAddLog(String.Format("Processing file: {0}...", fileName))

                    ' After each import, the first table of DatasetForProcessing is treated as the
                    ' file's rows and must hold the four columns checked next.
                    FExcelMgr.DoImportFile(fileName, True)

                    Dim dsProduct As DataSet = FExcelMgr.DatasetForProcessing

                    If dsProduct.Tables(0).Columns.IndexOf("AcStockID") < 0 Or
                    dsProduct.Tables(0).Columns.IndexOf("AcStockUomId") < 0 Or
                    dsProduct.Tables(0).Columns.IndexOf("LocationID") < 0 Or
                    dsProduct.Tables(0).Columns.IndexOf("AvailableQTY") < 0 Then

                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0} {1}{1}Columns must exists for AcStockID; AcStockUomId; LocationID; AvailableQTY",
                                                              fileName, vbCrLf))

                        ' A file missing a required column is moved by copy and delete,
                        ' overwriting any same-named file in Error. If the move fails, it stays in
                        ' place and is picked up again next run.
                        If Not IO.Directory.Exists(ErrPath) Then
                            IO.Directory.CreateDirectory(ErrPath)
                        End If
                        Try
                            File.Copy(fileName, Path.Combine(ErrPath, Path.GetFileName(fileName)), True)
                            File.Delete(fileName)
                            Continue For
                        Catch ex As Exception
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", ErrPath, ex.Message))
                            Continue For
                        End Try

                    End If

                    ' File-level flag: the first failed batch clears it, which stops reading
                    ' further rows and decides between archiving the file and recording the resume
                    ' point.
                    Dim IsSuccess As Boolean = True

                    Dim newrlist As New List(Of POST_ApiUploadProductQuantity_Request)

                    ' The resume state is reread for every file, so a state saved by an earlier
                    ' file in the same run is already visible. It gives the file that last failed,
                    ' whether it failed, and the batch number it failed at.
                    Dim drRunTimeVar As DataRow = SmartClientEmbeddedDB.Instance.GetDataRow_TableDBConnection(FAcDBConnection.AcDBConnectionID)
                    Dim UploadProductQuantityFileName As String = drRunTimeVar("Shoppe2GoUploadProductQuantityFileName").ToString
                    Dim IsUploadProductQuantityError As Boolean = drRunTimeVar("Shoppe2GoUploadProductQuantityIsError").ToString.Equals("Y")
                    Dim UploadProductQuantityErrorAtBatchNo As Integer = Convert.ToInt32(drRunTimeVar("Shoppe2GoUploadProductQuantityErrorAtBatchNo"))

                    ' Records per batch must be positive: zero makes the Decimal.Divide and Mod
                    ' below throw when rows exist, which ends the whole run through the outer
                    ' Catch.
                    Dim iBatch As Integer = Convert.ToInt32(drRunTimeVar("Shoppe2GoUploadProductQuantityRecordPerBatch"))
                    Dim iCurrItemNo As Integer = 1
                    Dim TotalItems As Integer = 0

                    Dim TotalBatch As Integer = 1
                    Dim CurrBatchNo As Integer = 1

                    If dsProduct.Tables(0).Rows.Count > 0 Then
                        TotalItems = dsProduct.Tables(0).Rows.Count
                        ' The rows are split into whole batches rounded up: 250 rows with 100 per
                        ' batch gives 2.5, so 3. An empty sheet keeps TotalBatch at 1 and
                        ' TotalItems at 0.
                        TotalBatch = Math.Ceiling(Decimal.Divide(TotalItems, iBatch))
                    End If

                    pbarMaster.Properties.Maximum = TotalBatch
                    pbarMaster.Position = 0

                    For Each drProduct As DataRow In dsProduct.Tables(0).Rows

                        Dim pr As New POST_ApiUploadProductQuantity_Request
                        pr.AcStockID = drProduct("AcStockID").ToString
                        pr.AcStockUOMID = drProduct("AcStockUOMID").ToString
                        pr.AcLocationID = drProduct("LocationID").ToString
                        ' A row with a blank or non-numeric AvailableQTY is reported and skipped.
                        If Not IsNumeric(drProduct("AvailableQTY")) Then
                            SyncErrorLog.AppendLine(String.Format("File: {0}, Stock ID: {1}, Error: Invalid AvailableQTY value", fileName, pr.AcStockID))
                            Continue For
                        End If
                        pr.StockQuantity = Convert.ToDecimal(drProduct("AvailableQTY"))

                        'Add to list
                        lblProgress.Text = String.Format("Processing records {0} / {1}...", iCurrItemNo.ToString, TotalItems.ToString)
                        System.Windows.Forms.Application.DoEvents()
                        newrlist.Add(pr)


                        'Upload Per Batch
                        If iCurrItemNo Mod iBatch = 0 Then

                            pbarMaster.Position += 1
                            lblProgress.Text = String.Format("Uploading batch {0} / {1}...", CurrBatchNo.ToString, TotalBatch.ToString)
                            DoAddLog(String.Format("Uploading batch {0} / {1}...", CurrBatchNo.ToString, TotalBatch.ToString))
                            System.Windows.Forms.Application.DoEvents()

                            Dim strAccessToken As String = AcShoppe2GoIdentity
                            Dim GivadoAPIManager As New GivadoAPIManager(AcShoppe2GoAPIUrl, strAccessToken)

                            Dim IsBatchSuccess As Boolean = False
                            Dim LogBuilder As New System.Text.StringBuilder
                            Dim ErrStr As String = String.Empty

                            Try

                                LogBuilder.AppendLine(String.Format("File: {0}", fileName))
                                LogBuilder.AppendLine(String.Format("Records per batch: {0}", iBatch.ToString))
                                ' Resume rule: when this exact path is the recorded failed file,
                                ' batches numbered below the recorded batch are not sent again and
                                ' count as successful. Example: a failure recorded at batch 3
                                ' skips batches 1 and 2 and uploads from 3 on. This holds only if
                                ' the file and batch size are unchanged.
                                If UploadProductQuantityFileName = fileName And IsUploadProductQuantityError Then

                                    If CurrBatchNo < UploadProductQuantityErrorAtBatchNo Then
                                        DoAddLog(String.Format("Skipping processed batch {0} / {1}...", CurrBatchNo.ToString, TotalBatch.ToString))
                                        System.Windows.Forms.Application.DoEvents()
                                        IsBatchSuccess = True
                                    Else
                                        System.Windows.Forms.Application.DoEvents()
                                        Dim upResult As POST_Upload_Result = GivadoAPIManager.UploadProductQuantity(newrlist, ErrStr)
                                        If upResult.success = 1 Then
                                            IsBatchSuccess = True
                                        End If
                                        Dim LogStr As String = Newtonsoft.Json.JsonConvert.SerializeObject(upResult)
                                        LogBuilder.AppendLine(LogStr)
                                    End If
                                Else
                                    Dim upResult As POST_Upload_Result = GivadoAPIManager.UploadProductQuantity(newrlist, ErrStr)
                                    If upResult.success = 1 Then
                                        IsBatchSuccess = True
                                    End If
                                    Dim LogStr As String = Newtonsoft.Json.JsonConvert.SerializeObject(upResult)
                                    LogBuilder.AppendLine(LogStr)
                                End If

                            Catch ex As Net.WebException
                                ' WebException handling is the same as in the price job: the
                                ' message is logged, and the status and response body are added
                                ' when a response with content exists.
                                IsBatchSuccess = False
                                LogBuilder.AppendLine(ex.Message)
                                Try
                                    If ex.Response.ContentLength > 0 Then
                                        LogBuilder.AppendLine(String.Format("Status: {0}", ex.Status.ToString))
                                        Dim RespStr As String = String.Empty
                                        Using sr As StreamReader = New StreamReader(ex.Response.GetResponseStream())
                                            RespStr = sr.ReadToEnd()
                                        End Using
                                        LogBuilder.AppendLine(RespStr)
                                    End If
                                Catch ex2 As Exception

                                End Try

                            Catch ex As Exception
                                IsBatchSuccess = False
                                LogBuilder.AppendLine(ex.Message)
                            End Try

                            ' Only a failed batch writes its log to SyncErrorLog; successful
                            ' batches leave no entry. The list is cleared after every batch, and the
                            ' batch number advances after every successful or skipped batch.
                            If Not IsBatchSuccess Then
                                ' CurrBatchNo is not advanced for a failed batch, so it still
                                ' names that batch when it is saved as the resume point.
                                IsSuccess = False

                                SyncErrorLog.AppendLine(LogBuilder.ToString)
                            End If
                            ' The list is emptied even after a failure, so a failed batch's rows
                            ' are not carried into the remaining-batch upload, which is skipped
                            ' anyway once IsSuccess is False.
                            newrlist.Clear()

                            If IsBatchSuccess Then CurrBatchNo += 1

                        End If
                        iCurrItemNo += 1

                        ' Checked after every row, so no further rows are read once a batch fails.
                        If Not IsSuccess Then
                            Exit For
                        End If

                    Next

                    'UPLOAD REMAINING BATCH
                    If newrlist.Count > 0 And IsSuccess Then
                        pbarMaster.Position += 1
                        lblProgress.Text = String.Format("Uploading batch {0} / {1}...", CurrBatchNo.ToString, TotalBatch.ToString)
                        DoAddLog(String.Format("Uploading batch {0} / {1}...", CurrBatchNo.ToString, TotalBatch.ToString))
                        System.Windows.Forms.Application.DoEvents()

                        Dim strAccessToken As String = AcShoppe2GoIdentity
                        Dim GivadoAPIManager As New GivadoAPIManager(AcShoppe2GoAPIUrl, strAccessToken)

                        Dim IsBatchSuccess As Boolean = False
                        Dim LogBuilder As New System.Text.StringBuilder
                        Dim ErrStr As String = String.Empty

                        Try


                            LogBuilder.AppendLine(String.Format("File: {0}", fileName))
                            LogBuilder.AppendLine(String.Format("Records per batch: {0}", iBatch.ToString))
                            LogBuilder.AppendLine(String.Format("Uploading batch {0} / {1}...", CurrBatchNo.ToString, TotalBatch.ToString))

                            ' The same resume rule as inside the loop applies, so a failure
                            ' recorded at the final partial batch resends only that batch.
                            If UploadProductQuantityFileName = fileName And IsUploadProductQuantityError Then

                                If CurrBatchNo < UploadProductQuantityErrorAtBatchNo Then
                                    DoAddLog(String.Format("Skipping processed batch {0} / {1}...", CurrBatchNo.ToString, TotalBatch.ToString))
                                    System.Windows.Forms.Application.DoEvents()
                                    IsBatchSuccess = True
                                Else
                                    System.Windows.Forms.Application.DoEvents()
                                    Dim upResult As POST_Upload_Result = GivadoAPIManager.UploadProductQuantity(newrlist, ErrStr)
                                    If upResult.success = 1 Then
                                        IsBatchSuccess = True
                                    End If
                                    Dim LogStr As String = Newtonsoft.Json.JsonConvert.SerializeObject(upResult)
                                    LogBuilder.AppendLine(LogStr)
                                End If
                            Else
                                Dim upResult As POST_Upload_Result = GivadoAPIManager.UploadProductQuantity(newrlist, ErrStr)
                                If upResult.success = 1 Then
                                    IsBatchSuccess = True
                                End If
                                Dim LogStr As String = Newtonsoft.Json.JsonConvert.SerializeObject(upResult)
                                LogBuilder.AppendLine(LogStr)
                            End If
                        Catch ex As Net.WebException
                            IsBatchSuccess = False
                            LogBuilder.AppendLine(ex.Message)
                            Try
                                If ex.Response.ContentLength > 0 Then
                                    LogBuilder.AppendLine(String.Format("Status: {0}", ex.Status.ToString))
                                    Dim RespStr As String = String.Empty
                                    Using sr As StreamReader = New StreamReader(ex.Response.GetResponseStream())
                                        RespStr = sr.ReadToEnd()
                                    End Using
                                    LogBuilder.AppendLine(RespStr)
                                End If
                            Catch ex2 As Exception

                            End Try

                        Catch ex As Exception
                            IsBatchSuccess = False
                            LogBuilder.AppendLine(ex.Message)
                        End Try

                        ' Failure here also clears IsSuccess; CurrBatchNo still names this batch
                        ' for the saved resume point.
                        If Not IsBatchSuccess Then
                            IsSuccess = False

                            SyncErrorLog.AppendLine(LogBuilder.ToString)
                        End If

                    End If

                    ' After a full upload, the file is moved to Processed, overwriting a
                    ' same-named file there. The state is then reset to this path with no error
                    ' and batch 0, so a later file with the same path is not treated as a resume.
                    If IsSuccess Then

                        If Not IO.Directory.Exists(ArchivePath) Then
                            IO.Directory.CreateDirectory(ArchivePath)
                        End If
                        Try
                            File.Copy(fileName, Path.Combine(ArchivePath, Path.GetFileName(fileName)), True)
                            File.Delete(fileName)
                        Catch ex As Exception
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", ArchivePath, ex.Message))
                        End Try

                        Try

                            ' Exceptions while saving the state are swallowed; the file has
                            ' already been moved.
                            Dim drFTPRunTime As DataRow = SmartClientEmbeddedDB.Instance.GetDataRow_TableDBConnection(FAcDBConnection.AcDBConnectionID)
                            drFTPRunTime("Shoppe2GoUploadProductQuantityFileName") = fileName
                            drFTPRunTime("Shoppe2GoUploadProductQuantityIsError") = "N"
                            drFTPRunTime("Shoppe2GoUploadProductQuantityErrorAtBatchNo") = 0
                            SmartClientEmbeddedDB.Instance.DoSaveXML()

                        Catch ex As Exception

                        End Try

                    Else

                        ' After a failure, all of SyncErrorLog so far, including entries from
                        ' earlier stores and files, goes to a timestamped text file in the source
                        ' folder. The data file is left in place to be retried next run.
                        Try

                            File.WriteAllText(Path.Combine(ProductQuantityFilePath, String.Format("Upload_Error_Log_{0}.txt", Now.ToString("yyyyMMddHHmmss"))),
                                              SyncErrorLog.ToString)

                            ' The state write shares the Try with the log file write, so if
                            ' writing the log throws, the resume point is not saved and the next
                            ' run uploads this file from batch 1.
                            Dim drFTPRunTime As DataRow = SmartClientEmbeddedDB.Instance.GetDataRow_TableDBConnection(FAcDBConnection.AcDBConnectionID)
                            drFTPRunTime("Shoppe2GoUploadProductQuantityFileName") = fileName
                            drFTPRunTime("Shoppe2GoUploadProductQuantityIsError") = "Y"
                            drFTPRunTime("Shoppe2GoUploadProductQuantityErrorAtBatchNo") = CurrBatchNo
                            SmartClientEmbeddedDB.Instance.DoSaveXML()

                        Catch ex As Exception

                        End Try


                    End If

                Next

            Next

            ' Reached after all stores and files, whether or not single files failed.
            mResult = True

        Catch ex As Exception
            mResult = False
            ' An exception here, for example from the folder scan, the import, the batch size or
            ' the state row, ends all remaining stores and files.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' The connection is closed and the label reset whether the run finished or was cut
            ' short.
            ConSintro.Close()
            lblProgress.Text = "-"
        End Try

        Return mResult
    End Function


End Class

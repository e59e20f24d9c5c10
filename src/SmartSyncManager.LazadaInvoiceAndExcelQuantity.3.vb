' Exports SQL query results to one Excel workbook per marketplace store, and pushes stock
' quantities from Excel workbooks back to the Lazada and Shopee APIs. The two export functions run
' a caller-supplied query, split the rows by store ID and fill a FlexCel template once per store.
' Each workbook is written as an .xlsx file into that marketplace's template folder. The two sync
' functions scan that same folder for .xlsx files, look up each row's store in the database and
' send one update per row. Each file is then moved into an Error or Processed subfolder. Every
' function returns accumulated error text, and an empty string means nothing was reported.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports ValbeRo.SmartShopee.V2.POCO
Imports FlexCel.Report

Partial Public Class SmartSyncManager
    ''' <summary>
    ''' Writes one "(StoreID) Lazada Products.xlsx" per distinct AcLazadaStoreID in the query
    ''' result, so the query must return that column. Any failure stops the remaining stores and is
    ''' returned as text that includes the SQL.
    ''' </summary>
    Public Function DoProcess_Export_Lazada_Products_To_Excel(ByVal paramExportScript As String, ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim objConn As SqlConnection = paramConnection

        Dim strSQL As String = paramExportScript
        Dim outputResult As StringBuilder = New StringBuilder

        Try
            DoAddLog(String.Format("Executing Export Data (Excel): {1}...{0}{0}{2}", vbCrLf, "Export Lazada Products to Excel", strSQL))

            ' The adapter's default SelectCommand is replaced below by one with a 600 second
            ' timeout, so long export queries are not cut off at the default limit.
            Using daSQL As New SqlDataAdapter(strSQL, objConn)
                Dim objCmd As New SqlCommand
                objCmd.Connection = objConn
                objCmd.CommandTimeout = 600
                objCmd.CommandType = CommandType.Text
                objCmd.CommandText = strSQL

                daSQL.SelectCommand = objCmd

                Dim dsSource As DataTable = New DataTable

                ' Fill opens the connection if it is closed and closes it again afterwards, so the
                ' caller may pass the connection either open or closed.
                daSQL.Fill(dsSource)

                'load data into Template
                Dim outputFileName As String = String.Format("{0}\{1}", Application.StartupPath, "Export Template\Marketplace\Lazada\LazadaProducts.xls")
                ' A single report object is reused for every store in the loop below.
                Dim fc As FlexCelReport = New FlexCelReport(True)
                Dim targetFileName As String = String.Empty

                dsSource.TableName = "LazadaProducts"
                Dim tableNameInExcel As String = "Lazada"

                ' ToTable(True, column) yields one row per distinct store ID. For example, store
                ' IDs A, A, B give two passes and two workbooks.
                For Each exportRow As DataRow In dsSource.DefaultView.ToTable(True, "AcLazadaStoreID").Rows
                    Dim brandname As String = exportRow("AcLazadaStoreID").ToString

                    ' Doubling single quotes keeps the DataTable filter expression valid. For
                    ' example, O'Brien becomes AcLazadaStoreID = 'O''Brien'.
                    Dim filterString As String = String.Format("AcLazadaStoreID = '{0}'", brandname.Replace("'", "''"))

                    ' Clone copies only the columns, so dtGroup starts empty and receives just
                    ' this store's rows.
                    Dim dtGroup As DataTable = dsSource.Clone
                    Dim rows() As DataRow = dsSource.Select(filterString)

                    For Each r In rows
                        dtGroup.ImportRow(r)
                    Next

                    'get the corresponding template to be used 
                    fc.AddTable(tableNameInExcel, dtGroup)

                    ' The store ID becomes part of the file name. An existing workbook for the
                    ' same store is written over by the Run call below.
                    targetFileName = String.Format("{0}\Export Template\Marketplace\Lazada\({1}) Lazada Products.xlsx", Application.StartupPath, brandname)
                    outputFileName = String.Format("{0}\Export Template\Marketplace\Lazada\{1}", Application.StartupPath, "LazadaProductTemplate.xls")
                    ' Reads the LazadaProductTemplate.xls template and fills its "Lazada" table
                    ' with dtGroup to produce the target workbook.
                    fc.Run(outputFileName, targetFileName)

                    ' Lets the UI thread process pending messages between workbooks, because the
                    ' whole export runs synchronously on it.
                    Application.DoEvents()
                Next

            End Using

        Catch ex As Exception
            ' The message carries the SQL text, so a failing script can be identified from the
            ' returned string alone.
            outputResult.AppendLine(String.Format("Error on [Export Data] {0}{1}{2}", strSQL, vbCrLf, ex.Message))
        End Try


        ' Empty when the query and every workbook succeeded.
        Return outputResult.ToString
    End Function

    ''' <summary>
    ''' Works the same way as the Lazada export, grouped on AcShopeeStoreID with the Shopee template
    ''' folder. On failure only the exception message is returned, without the SQL.
    ''' </summary>
    Public Function DoProcess_Export_Shopee_Products_To_Excel(ByVal paramExportScript As String, ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim objConn As SqlConnection = paramConnection

        Dim strSQL As String = paramExportScript
        Dim outputResult As StringBuilder = New StringBuilder

        Try
            DoAddLog(String.Format("Executing Export Data (Excel): {1}...{0}{0}{2}", vbCrLf, "Export Shopee Products to Excel", strSQL))

            Using daSQL As New SqlDataAdapter(strSQL, objConn)
                Dim objCmd As New SqlCommand
                objCmd.Connection = objConn
                objCmd.CommandTimeout = 600
                objCmd.CommandType = CommandType.Text
                objCmd.CommandText = strSQL

                daSQL.SelectCommand = objCmd

                Dim dsSource As DataTable = New DataTable

                daSQL.Fill(dsSource)

                'load data into Template
                Dim outputFileName As String = String.Format("{0}\{1}", Application.StartupPath, "Export Template\Marketplace\Shopee\ShopeeProducts.xls")
                Dim fc As FlexCelReport = New FlexCelReport(True)
                Dim targetFileName As String = String.Empty

                dsSource.TableName = "ShopeeProducts"
                Dim tableNameInExcel As String = "Shopee"

                ' One workbook is produced per distinct AcShopeeStoreID value.
                For Each exportRow As DataRow In dsSource.DefaultView.ToTable(True, "AcShopeeStoreID").Rows
                    Dim brandname As String = exportRow("AcShopeeStoreID").ToString

                    ' Single quotes are doubled so the filter expression parses.
                    Dim filterString As String = String.Format("AcShopeeStoreID = '{0}'", brandname.Replace("'", "''"))

                    Dim dtGroup As DataTable = dsSource.Clone
                    Dim rows() As DataRow = dsSource.Select(filterString)

                    For Each r In rows
                        dtGroup.ImportRow(r)
                    Next

                    'get the corresponding template to be used 
                    fc.AddTable(tableNameInExcel, dtGroup)

                    ' This .xlsx lands in the folder that the Shopee quantity sync scans, so it
                    ' becomes sync input unless it is moved away.
                    targetFileName = String.Format("{0}\Export Template\Marketplace\Shopee\({1}) Shopee Products.xlsx", Application.StartupPath, brandname)
                    outputFileName = String.Format("{0}\Export Template\Marketplace\Shopee\{1}", Application.StartupPath, "ShopeeProductTemplate.xls")
                    fc.Run(outputFileName, targetFileName)

                    Application.DoEvents()
                Next

            End Using

        Catch ex As Exception
            ' The first error ends the loop, so stores after the failing one get no workbook.
            outputResult.AppendLine(ex.Message)
        End Try


        Return outputResult.ToString
    End Function

    ''' <summary>
    ''' Sends each row's seller SKU and quantity to Lazada for every .xlsx file in the Lazada
    ''' template folder. Each file is then moved to Error if required columns are missing, or to
    ''' Processed otherwise, whatever the per-row results. API failures are collected in the
    ''' returned text.
    ''' </summary>
    Public Function DoProcess_Sync_Lazada_Quantity_From_Excel(ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim objConn As SqlConnection = paramConnection

        Dim mgrExcel As SmartExcelLib = New SmartExcelLib

        ' The export writes its workbooks into this same folder.
        Dim pathNormal As String = String.Format("{0}\{1}", Application.StartupPath, "Export Template\Marketplace\Lazada")
        Dim pathError As String = System.IO.Path.Combine(pathNormal, "Error")
        Dim pathProcessed As String = System.IO.Path.Combine(pathNormal, "Processed")

        ' Only top-level .xlsx files match, so the .xls templates and files already moved into
        ' Error or Processed are not picked up again.
        Dim files = Directory.GetFiles(pathNormal, "*.xlsx", SearchOption.TopDirectoryOnly)

        ' Sorting fixes the processing order by path name, so files are handled alphabetically
        ' rather than in file system order.
        Array.Sort(files)

        Dim outputResult As StringBuilder = New StringBuilder

        For Each filename As String In files

            DoAddLog(String.Format("Processing file: {0}...", filename))

            ' The same importer is reused for every file, and its DatasetForProcessing is read
            ' right after each import. Only the first table of that dataset is checked and used.
            mgrExcel.DoImportFile(filename, True)
            Dim ds As DataSet = mgrExcel.DatasetForProcessing

            ' All three columns must be present. A file lacking any of them has none of its rows
            ' sent.
            If ds.Tables(0).Columns.IndexOf("AcLazadaStoreID") < 0 Or ds.Tables(0).Columns.IndexOf("LZD_SellerSKU") < 0 Or ds.Tables(0).Columns.IndexOf("LZD_Quantity") < 0 Then
                'rename or move file
                outputResult.AppendLine()
                outputResult.AppendLine(String.Format("Invalid File Format: {0} {1}{1}Columns must exists for LazadaStoreID; SKU; Quantity", filename, vbCrLf))

                ' Copy-then-delete is used to move the file, and the copy overwrites any file of
                ' the same name already in Error. If the delete fails, the file stays in place and
                ' is scanned again next run.
                If Directory.Exists(pathError) = False Then Directory.CreateDirectory(pathError)

                Try

                    IO.File.Copy(filename, System.IO.Path.Combine(pathError, System.IO.Path.GetFileName(filename)), True)

                    IO.File.Delete(filename)
                Catch ex As Exception
                    outputResult.AppendLine(String.Format("Failed to move file to {0}. {1}", pathError, ex.Message))
                End Try

            Else

                ' Each row triggers its own store lookup and API call, so a file with 100 rows
                ' makes 100 database queries and up to 100 requests.
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim AcLazadaStoreID As String = dr("AcLazadaStoreID").ToString
                    Dim SellerSku As String = dr("LZD_SellerSKU").ToString
                    Dim Quantity As String = dr("LZD_Quantity").ToString

                    Dim dtLazadaStore As DataTable = New DataTable

                    ' The store ID is passed as a parameter rather than concatenated into the SQL.
                    Using daSQL As New SqlDataAdapter("SELECT * FROM AcLazadaStore WHERE AcLazadaStoreID = @AcLazadaStoreID", objConn)
                        daSQL.SelectCommand.Parameters.AddWithValue("AcLazadaStoreID", AcLazadaStoreID)
                        daSQL.Fill(dtLazadaStore)
                        Application.DoEvents()
                    End Using

                    ' A row whose store ID is not found in AcLazadaStore is skipped without any
                    ' message.
                    If dtLazadaStore.Rows.Count > 0 Then
                        Dim drStore As DataRow = dtLazadaStore.Rows(0)

                        Dim currentLazadaStore As SmartLazadaOPStore = New SmartLazadaOPStore(drStore)
                        Dim magrLazada As SmartLazadaOPManager = New SmartLazadaOPManager(currentLazadaStore)

                        ' Only quantity is meant to change here, so Price and SalePrice are sent
                        ' as empty strings. The quantity text goes through unchanged from the
                        ' cell.
                        Dim objSKUPQ As SmartLazadaOP_ProductAPI_UpdatePriceQuantity = New SmartLazadaOP_ProductAPI_UpdatePriceQuantity
                        With objSKUPQ
                            .SellerSku = SellerSku
                            .Quantity = Quantity
                            .Price = String.Empty
                            .SalePrice = String.Empty
                        End With

                        Dim RequestID As String = String.Empty
                        Dim RawJsonResponse As String = String.Empty
                        Dim errorMessage As SmartLazadaOP_ErrorResponse = Nothing
                        ' On failure the error object filled by UpdatePriceQuantity supplies the
                        ' message, and the loop carries on with the next row.
                        If magrLazada.UpdatePriceQuantity(objSKUPQ, errorMessage, RequestID, RawJsonResponse) = False Then
                            outputResult.AppendLine(errorMessage.Message)
                        End If
                    End If
                Next

                ' Reached after every row, even when some updates failed, so a partly applied file
                ' is still treated as processed.
                If Directory.Exists(pathProcessed) = False Then Directory.CreateDirectory(pathProcessed)

                Try
                    'lets copy and delete the file.
                    IO.File.Copy(filename, System.IO.Path.Combine(pathProcessed, System.IO.Path.GetFileName(filename)), True)

                    ' Runs only if the copy succeeded, so a failed copy leaves the original file
                    ' in place.
                    IO.File.Delete(filename)
                Catch ex As Exception
                    outputResult.AppendLine(ex.Message)
                End Try
            End If
        Next

        Return outputResult.ToString
    End Function

    ''' <summary>
    ''' Mirrors the Lazada sync for Shopee, using item ID, variation ID and stock columns. For each
    ''' row it builds a stock update request and obtains a manager with a fresh access token. It
    ''' records each failure entry from the response.
    ''' </summary>
    Public Function DoProcess_Sync_Shopee_Quantity_From_Excel(ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim objConn As SqlConnection = paramConnection

        Dim mgrExcel As SmartExcelLib = New SmartExcelLib

        Dim pathNormal As String = String.Format("{0}\{1}", Application.StartupPath, "Export Template\Marketplace\Shopee")
        Dim pathError As String = System.IO.Path.Combine(pathNormal, "Error")
        Dim pathProcessed As String = System.IO.Path.Combine(pathNormal, "Processed")

        Dim files = Directory.GetFiles(pathNormal, "*.xlsx", SearchOption.TopDirectoryOnly)

        Array.Sort(files)

        Dim outputResult As StringBuilder = New StringBuilder

        For Each filename As String In files

            DoAddLog(String.Format("Processing file: {0}...", filename))

            mgrExcel.DoImportFile(filename, True)
            Dim ds As DataSet = mgrExcel.DatasetForProcessing

            ' All four columns are required. A file missing any of them goes to the Error
            ' subfolder unprocessed.
            If ds.Tables(0).Columns.IndexOf("AcShopeeStoreID") < 0 Or ds.Tables(0).Columns.IndexOf("SHP_Item_ID") < 0 Or ds.Tables(0).Columns.IndexOf("SHP_Variation_ID") < 0 Or ds.Tables(0).Columns.IndexOf("SHP_Stock") < 0 Then
                'rename or move file
                outputResult.AppendLine()
                outputResult.AppendLine(String.Format("Invalid File Format: {0} {1}{1}Columns must exists for ShopeeStoreID; ShopeeItemID; ShopeeItemVariationID; Quantity", filename, vbCrLf))

                If Directory.Exists(pathError) = False Then Directory.CreateDirectory(pathError)

                Try

                    IO.File.Copy(filename, System.IO.Path.Combine(pathError, System.IO.Path.GetFileName(filename)), True)

                    IO.File.Delete(filename)
                Catch ex As Exception
                    outputResult.AppendLine(String.Format("Failed to move file to {0}. {1}", pathError, ex.Message))
                End Try

            Else

                ' Each cell is read as text and validated before any numeric conversion.
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim AcShopeeStoreID As String = dr("AcShopeeStoreID").ToString
                    Dim SHP_Item_ID As String = dr("SHP_Item_ID").ToString
                    Dim SHP_Variation_ID As String = dr("SHP_Variation_ID").ToString
                    Dim SHP_Stock As String = dr("SHP_Stock").ToString

                    Dim dtShopeeStore As DataTable = New DataTable

                    Using daSQL As New SqlDataAdapter("SELECT * FROM AcShopeeStore WHERE AcShopeeStoreID = @AcShopeeStoreID", objConn)
                        daSQL.SelectCommand.Parameters.AddWithValue("AcShopeeStoreID", AcShopeeStoreID)
                        daSQL.Fill(dtShopeeStore)
                        Application.DoEvents()
                    End Using

                    ' Rows whose store ID has no AcShopeeStore record are skipped silently.
                    If dtShopeeStore.Rows.Count > 0 Then
                        Dim drStore As DataRow = dtShopeeStore.Rows(0)

                        Dim currentShopeeStore As SmartShopeeOPStoreV2 = New SmartShopeeOPStoreV2(drStore)

                        Dim rqstBody As Product_UpdateStock_RequestBody = New Product_UpdateStock_RequestBody

                        ' Continue For moves on to the next row of the same file without making an
                        ' API call.
                        If Not IsNumeric(SHP_Stock) OrElse Not IsNumeric(SHP_Item_ID) OrElse Not IsNumeric(SHP_Variation_ID) Then
                            outputResult.AppendLine(String.Format("Store: {0}, ID: {1}, Error: {2}", currentShopeeStore.AcShopeeStoreID, SHP_Item_ID, "Invalid stock or ID value"))
                            Continue For
                        End If

                        ' A row with an empty or non-numeric stock or ID cell is reported and
                        ' skipped above. Negative stock is sent as 0, so -3 becomes 0. CInt
                        ' rounds to even, so 2.5 becomes 2.
                        If CDbl(SHP_Stock) < 0 Then SHP_Stock = CStr(0)

                        ' Holds the single model entry for this row. Each request updates exactly
                        ' one variation of one item.
                        Dim stockList As List(Of Product_UpdateStock_RequestBody.StockList) = New List(Of Product_UpdateStock_RequestBody.StockList)

                        ' CULng throws on a negative ID.
                        rqstBody.item_id = CULng(SHP_Item_ID)

                        ' The request carries one stock_list entry, which holds one seller_stock
                        ' entry.
                        With rqstBody

                            Dim stockItem As Product_UpdateStock_RequestBody.StockList = New Product_UpdateStock_RequestBody.StockList
                            ' The variation ID from the sheet is sent as model_id. A value such as
                            ' "7.5" passes IsNumeric and rounds to 8 here.
                            stockItem.model_id = CULng(SHP_Variation_ID)

                            With stockItem
                                Dim sellerStockList As List(Of Product_UpdateStock_RequestBody.SellerStock) = New List(Of Product_UpdateStock_RequestBody.SellerStock)
                                Dim sellerStockItem As Product_UpdateStock_RequestBody.SellerStock = New Product_UpdateStock_RequestBody.SellerStock
                                ' Stock was already clamped to zero or above, so the value sent is
                                ' never negative.
                                sellerStockItem.stock = CInt(SHP_Stock)
                                sellerStockList.Add(sellerStockItem)
                                .seller_stock = sellerStockList.ToArray()
                            End With

                            stockList.Add(stockItem)
                            .stock_list = stockList.ToArray()
                        End With

                        Try
                            ' A manager with a new access token is requested for every row, built
                            ' from the store record's URL, partner ID, key and shop ID. CLng
                            ' throws if the partner ID or shop ID is not numeric. The item ID and
                            ' stock list are passed directly rather than the whole request body.
                            Dim stockResponse As Product_UpdateStock_Response = SmartShopeeOPManagerV2Factory.GetInstance.GetManagerWithNewAccessToken(objConn, currentShopeeStore.ShopeeAPIURL, CLng(currentShopeeStore.ShopeePartnerID), currentShopeeStore.ShopeePartnerKey, CLng(currentShopeeStore.ShopeeShopID)).Product_UpdateStock(rqstBody.item_id, stockList.ToArray())

                            ' A reply can list failures even when no exception occurs. Each failed
                            ' entry adds a line with the store, item ID and failure reason.
                            If stockResponse.response.failure_list.Length > 0 Then
                                For Each failedItem As Product_UpdateStock_Response.Failure_List In stockResponse.response.failure_list

                                    Dim RawJSON As String = SmartShopee.V2.Shopee_WebRequestInfo_Container.GetInstance.ResponseBody
                                    outputResult.AppendLine(String.Format("Store: {0}, ID: {1}, Reason: {2}", currentShopeeStore.AcShopeeStoreID, SHP_Item_ID.ToString, failedItem.failed_reason))
                                Next
                            End If

                            If stockResponse.response.success_list.Length > 0 Then
                                For Each successItem As Product_UpdateStock_Response.Success_List In stockResponse.response.success_list

                                    Dim RawJSON As String = SmartShopee.V2.Shopee_WebRequestInfo_Container.GetInstance.ResponseBody

                                Next
                            End If
                        Catch ex As SmartShopee.V2.ShopeeV2OPAPI_WebException
                            ' Only the Shopee web exception type is caught here, so any other
                            ' exception type leaves the method and stops the remaining files.
                            outputResult.AppendLine(String.Format("Store: {0}, ID: {1}, Error: {2}", currentShopeeStore.AcShopeeStoreID, SHP_Item_ID.ToString, ex.Message))
                        End Try
                    End If
                Next

                ' As in the Lazada sync, the file counts as processed even if some rows were
                ' skipped or rejected.
                If Directory.Exists(pathProcessed) = False Then Directory.CreateDirectory(pathProcessed)

                Try
                    'lets copy and delete the file.
                    IO.File.Copy(filename, System.IO.Path.Combine(pathProcessed, System.IO.Path.GetFileName(filename)), True)

                    IO.File.Delete(filename)
                Catch ex As Exception
                    outputResult.AppendLine(ex.Message)
                End Try
            End If
        Next

        ' Holds format, move and API errors for every file scanned; an empty string means none
        ' were reported.
        Return outputResult.ToString
    End Function

End Class

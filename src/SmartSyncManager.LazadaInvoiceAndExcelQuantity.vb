' Generates customer invoices for Lazada orders and pushes stock quantities read from Excel files
' to Lazada stores, both working through the caller's open SQL connection. The invoice pass walks
' each active store that has invoice generation turned on. It sets a per-store lock flag, asks a
' stored procedure for orders not yet matched to an invoice, and creates one invoice per order in
' its own transaction. For stores whose tax country is "SGP", it then recomputes GST figures on
' the saved invoice and posts it. The quantity pass reads each .xlsx file in a fixed folder, sends
' one price/quantity update per row, and moves the file to an Error or Processed subfolder.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Flow per store: lock check, lock set, prefix choice, fetch of unmatched orders, per-order
    ''' invoice creation with an optional tax recalculation, then unlock.
    ''' </summary>
    Function DoProcess_Generate_Lazada_CusInvoice(paramConnection As SqlClient.SqlConnection) As String
        Dim paramLoggedConnection As SqlClient.SqlConnection = paramConnection
        Dim CustomerID As String = String.Empty
        Dim OrderID As String = String.Empty
        Dim DocumentPrefix As String = String.Empty
        Dim tbAcLazadaStore As New DataTable
        ' Only active stores that have a store ID and are flagged to generate invoices for
        ' completed orders are loaded; this table sets how many times the loop at the While runs.
        Using cmd As New SqlClient.SqlDataAdapter("SELECT * FROM AcLazadaStore WHERE IsActive = 'Y' AND AcLazadaStoreID IS NOT NULL AND IsGenerateCusInvoiceforCompleted = 'Y'", paramLoggedConnection)
            cmd.Fill(tbAcLazadaStore)
            Application.DoEvents()
        End Using

        Dim LazadaCount As Integer = 0
        Dim returnText As New StringBuilder
        Dim FinalCount As Integer = 0
        Dim tbSelectedInvoice As New DataTable
        ' This count is taken across all stores, not per store; when it is zero, no store is
        ' processed at all.
        Using cmd As New SqlClient.SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcLazadaOrderStatus WHERE IsSelectedForInvoice = 'Y'", paramLoggedConnection)
            cmd.Fill(tbSelectedInvoice)
            Application.DoEvents()
        End Using
        ' COUNT returns a single row, so the loop only copies that one value into FinalCount.
        For Each RowItem As DataRow In tbSelectedInvoice.Rows
            FinalCount = RowItem("Result")
        Next
        If FinalCount > 0 Then
            ' Index-driven loop: LazadaCount must be advanced on every path, both at the lock skip
            ' and after the Finally, or the same store would repeat forever.
            While LazadaCount < tbAcLazadaStore.Rows.Count
                Dim RowItem As DataRow = tbAcLazadaStore.Rows(LazadaCount)
                Dim SmartLazadaObject As New SmartLazadaOPStore(RowItem)
                ' The configured day count is negated so that AddDays moves backwards; for
                ' example, 7 becomes -7, giving a start of midnight seven days before today.
                Dim LZD_InvoiceGeneratedFromDays As Integer = Convert.ToInt32(RowItem("LZD_InvoiceGeneratedFromDays") * -1)

                Dim DateFrom As DateTime
                DateFrom = Now.Date.AddDays(LZD_InvoiceGeneratedFromDays)

                Dim tbLock As New DataTable
                ' Any returned row means the store's lock flag is already set, so this run skips
                ' the store.
                Using cmd As New SqlCommand("SELECT 1 AS Result FROM AcLazadaStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcLazadaStoreID = @AcLazadaStoreID AND AcCompanyID = @AcCompanyID", paramLoggedConnection)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = 600
                    cmd.Parameters.AddWithValue("@AcLazadaStoreID", SmartLazadaObject.AcLazadaStoreID)
                    cmd.Parameters.AddWithValue("@AcCompanyID", RowItem("AcCompanyID").ToString())
                    cmd.ExecuteNonQuery()

                    Dim dtAdapter As New SqlDataAdapter(cmd)
                    dtAdapter.Fill(tbLock)
                    Application.DoEvents()
                End Using
                If tbLock.Rows.Count > 0 Then
                    LazadaCount += 1
                    Continue While
                End If
                ' The store's lock flag is set before any invoice work and cleared in a Finally
                ' block once every order of the store has been handled or an error ends the pass.
                ' While it is set, other runs skip this store.
                DoLockGenerateInvoice("LAZADA", "Y", SmartLazadaObject.AcLazadaStoreID, RowItem("AcCompanyID").ToString, paramLoggedConnection)
                ' The Try has no Catch, so an exception still clears the lock in the Finally and
                ' then leaves the method, ending the remaining stores.
                Try
                ' Reset per store so a prefix from the previous store is not reused. The setting
                ' "ORDER_ID" or an empty setting leaves the prefix empty; any other setting uses
                ' the store's document prefix when that prefix is not empty.
                DocumentPrefix = String.Empty
                If Not IsDBNull(RowItem("LZD_CusInvoicePrefixSetting").ToString) AndAlso RowItem("LZD_CusInvoicePrefixSetting").ToString <> String.Empty Then
                    If RowItem("LZD_CusInvoicePrefixSetting").ToString = "ORDER_ID" Then
                        DocumentPrefix = String.Empty
                    Else
                        If Not IsDBNull(RowItem("LZD_CusInvoiceDocumentPrefix").ToString) AndAlso RowItem("LZD_CusInvoiceDocumentPrefix").ToString <> String.Empty Then
                            DocumentPrefix = RowItem("LZD_CusInvoiceDocumentPrefix").ToString
                        End If
                    End If
                End If
                Dim tb As New DataTable
                ' Unmatched orders are fetched from the computed start date up to the end of
                ' today.
                Using cmd As New SqlClient.SqlCommand("pfMarketplaceLazadaGetUnmatchedOrders", paramLoggedConnection)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600
                    cmd.Parameters.AddWithValue("@AcCompanyID", RowItem("AcCompanyID").ToString())
                    cmd.Parameters.AddWithValue("@AcLazadaStoreID", SmartLazadaObject.AcLazadaStoreID)
                    cmd.Parameters.AddWithValue("@OrderDateFrom", DateFrom)
                    ' 23:59:59 on today's date makes the upper bound cover the whole current day.
                    cmd.Parameters.AddWithValue("@OrderDateTo", New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59))
                    cmd.ExecuteNonQuery()

                    Dim dtAdapter As New SqlClient.SqlDataAdapter(cmd)
                    dtAdapter.Fill(tb)
                    Application.DoEvents()
                End Using
                Dim AcCompanyID As String = RowItem("AcCompanyID").ToString
                ' The tax country is looked up once per store and decides whether the tax
                ' recalculation below runs for each order.
                Dim TaxCountryId As String = SmartGST.Instance(paramLoggedConnection).GSTCountryID(AcCompanyID)
                For Each RowItem2 As DataRow In tb.Rows
                    ' Rows missing either an order ID or a customer ID are skipped; both
                    ' conditions are evaluated because And does not short-circuit.
                    If RowItem2("LZD_OrderId").ToString <> String.Empty And RowItem2("CustomerID").ToString <> String.Empty Then

                        CustomerID = RowItem2("CustomerID").ToString
                        OrderID = RowItem2("LZD_OrderId").ToString

                        ' Each order gets its own transaction, so one failed order does not undo
                        ' the invoices already committed for earlier orders.
                        Dim DBTran As SqlTransaction = Nothing
                        Try
                            DBTran = paramLoggedConnection.BeginTransaction
                            Using cmd As New SqlCommand("pfMarketplaceLazadaOrderGenerateCustomerInvoice", paramLoggedConnection)
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.CommandTimeout = 600
                                cmd.Transaction = DBTran
                                With cmd.Parameters
                                    .AddWithValue("@OrderID", OrderID)
                                    .AddWithValue("@AcCompanyID", RowItem("AcCompanyID").ToString)
                                    .AddWithValue("@StoreID", SmartLazadaObject.AcLazadaStoreID)
                                    .AddWithValue("@CustomerID", CustomerID)
                                    .AddWithValue("@AcDocumentDID", "2060")
                                    .AddWithValue("@Prefix", DocumentPrefix)
                                End With
                                cmd.ExecuteNonQuery()

                                DBTran.Commit()
                            End Using
                        Catch ex As Exception
                            ' The rollback swallows the exception: nothing is logged or returned,
                            ' and the loop goes on to the tax step and then the next order.
                            If DBTran IsNot Nothing Then
                                DBTran.Rollback()
                            End If
                        End Try

                        ' Update Tax Amount After Create
                        If TaxCountryId.Equals("SGP") Then
                            ' The recalculation runs outside the creation transaction. It locates
                            ' the invoice through the marketplace match table, so it only acts on
                            ' an invoice the procedure actually recorded.
                            Dim AcCusInvoiceMID As String = String.Empty
                            Dim tbCusInvoiceM As New DataTable
                            Dim tbCusInvoiceD As New DataTable
                            ' TOP 1 takes one invoice number for this Lazada order ID from the
                            ' match table.
                            Using cmd As New SqlClient.SqlCommand("SELECT TOP 1 DocumentNo FROM AcDocumentMatchMarketPlace WHERE DocumentType = 'Customer Invoice' AND AcDocumentChannelOrderID = @AcDocumentChannelOrderID AND AcDocumentChannelID = 'LAZADA'", paramLoggedConnection)
                                cmd.Parameters.AddWithValue("@AcDocumentChannelOrderID", OrderID)
                                ' A Nothing result means no invoice is recorded for this order.
                                If cmd.ExecuteScalar IsNot Nothing Then
                                    AcCusInvoiceMID = cmd.ExecuteScalar.ToString
                                Else
                                    AcCusInvoiceMID = String.Empty
                                    ' Continue For leaves the Using block, disposing the command,
                                    ' and moves on to the next order row.
                                    Continue For
                                End If
                            End Using

                            tbCusInvoiceM.TableName = "AcCusInvoiceM"
                            tbCusInvoiceD.TableName = "AcCusInvoiceD"

                            Dim MCmd As New SqlCommand("SELECT * FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @AcCusInvoiceMID", paramLoggedConnection)
                            MCmd.Parameters.AddWithValue("AcCusInvoiceMID", AcCusInvoiceMID)
                            Dim MAdapter As New SqlDataAdapter
                            MAdapter.SelectCommand = MCmd
                            ' The command builder derives update commands from the SELECT, so the
                            ' Update calls further down can write the edited rows back; this needs
                            ' the selected table to have a primary key.
                            Dim MBuilder As New SqlCommandBuilder(MAdapter)
                            MAdapter.Fill(tbCusInvoiceM)

                            Dim DCmd As New SqlCommand("SELECT * FROM AcCusInvoiceD WHERE AcCusInvoiceMID = @AcCusInvoiceMID", paramLoggedConnection)
                            DCmd.Parameters.AddWithValue("AcCusInvoiceMID", AcCusInvoiceMID)
                            Dim DAdapter As New SqlDataAdapter
                            DAdapter.SelectCommand = DCmd
                            Dim DBuilder As New SqlCommandBuilder(DAdapter)
                            DAdapter.Fill(tbCusInvoiceD)

                            ' The query filters on one invoice ID, so this loop covers only the
                            ' master rows returned for that ID.
                            For Each MRow As DataRow In tbCusInvoiceM.Rows

                                For Each DRow As DataRow In tbCusInvoiceD.Rows
                                    Dim ItemTaxCodeID As String = DRow("AcTaxID").ToString()
                                    ' The GST percent is resolved from each line's own tax code as
                                    ' of the invoice's document date, so lines with different
                                    ' codes can get different rates.
                                    Dim ItemGSTPercent As Decimal = SmartGST.Instance(paramLoggedConnection).TaxPercent(ItemTaxCodeID, Convert.ToDateTime(MRow("DocumentDate")))
                                    DRow("ItemGSTPercent") = ItemGSTPercent

                                    Dim ItemUnitPriceInput As Decimal = Convert.ToDecimal(DRow("ItemUnitPriceInput"))
                                    Dim ItemQuantity As Decimal = Convert.ToDecimal(DRow("ItemQuantity"))
                                    Dim ItemDiscountType As String = DRow("ItemDiscountType").ToString()
                                    Dim ItemCurrencyRate As Decimal = Convert.ToDecimal(DRow("ItemCurrencyRate"))
                                    Dim ItemIsGSTInclusive As Boolean = DRow("ItemIsGSTInclusive").ToString().Equals("Y")

                                    Dim DetailCal As SmartCusInvoiceDetailCalculator
                                    ' Only the unit price without GST is taken from the line
                                    ' calculator; the other line amounts stay as stored.
                                    DetailCal = New SmartCusInvoiceDetailCalculator(ItemUnitPriceInput, ItemQuantity, ItemDiscountType, ItemCurrencyRate, MRow("IsEnableGST").ToString().Equals("Y"), ItemIsGSTInclusive, ItemGSTPercent, MRow("IsEnableSLT").ToString().Equals("Y"), MRow("IsEnableSVT").ToString().Equals("Y"), "")
                                    DRow("ItemUnitPriceWithoutGST") = DetailCal.ItemUnitPriceWithoutGST
                                Next

                                Dim DocumentDiscountType As String = MRow("DocumentDiscountType").ToString()
                                Dim CurrencyRate As Decimal = Convert.ToDecimal(MRow("CurrencyRate"))
                                Dim IsRoundCent As Boolean = MRow("IsRoundCent").ToString().Equals("Y")

                                Dim HCal As SmartCusInvoiceMasterCalculator
                                ' The master calculator reads the detail table after the loop
                                ' above has updated each line's percent and net unit price, so
                                ' that loop must run first.
                                HCal = New SmartCusInvoiceMasterCalculator(tbCusInvoiceD, DocumentDiscountType, CurrencyRate, MRow("IsEnableGST").ToString().Equals("Y"), MRow("IsEnableSLT").ToString().Equals("Y"), MRow("IsEnableSVT").ToString().Equals("Y"), True, IsRoundCent)
                                ' Every document total, in both document and local currency, is
                                ' overwritten from the calculator's results.
                                MRow("DocumentItemGrossTotal") = HCal.DocumentItemGrossTotal
                                MRow("DocumentItemDiscountTotal") = HCal.DocumentItemDiscountTotal
                                MRow("DocumentItemTotalPrice") = HCal.DocumentItemTotalPrice
                                MRow("DocumentDiscountType") = HCal.DocumentDiscountType
                                MRow("DocumentDiscountAmount") = HCal.DocumentDiscountAmount
                                MRow("DocumentNetAmount") = HCal.DocumentNetAmount
                                MRow("DocumentCentBalance") = HCal.DocumentCentBalance
                                MRow("DocumentFinalAmount") = HCal.DocumentFinalAmount
                                MRow("DocumentItemGrossTotalWithGST") = HCal.DocumentItemGrossTotalWithGST
                                MRow("DocumentItemGrossTotalWithoutGST") = HCal.DocumentItemGrossTotalWithoutGST
                                MRow("DocumentItemDiscountAmountWithGST") = HCal.DocumentItemDiscountAmountWithGST
                                MRow("DocumentItemDiscountAmountWithoutGST") = HCal.DocumentItemDiscountAmountWithoutGST
                                MRow("DocumentItemTotalPriceWithGST") = HCal.DocumentItemTotalPriceWithGST
                                MRow("DocumentItemTotalPriceWithoutGST") = HCal.DocumentItemTotalPriceWithoutGST
                                MRow("DocumentItemGSTAmount") = HCal.DocumentItemGSTAmount
                                MRow("DocumentItemLocalGSTAmount") = HCal.DocumentItemLocalGSTAmount
                                MRow("DocumentLocalItemGrossTotal") = HCal.DocumentLocalItemGrossTotal
                                MRow("DocumentLocalItemGrossTotalWithGST") = HCal.DocumentLocalItemGrossTotalWithGST
                                MRow("DocumentLocalItemGrossTotalWithoutGST") = HCal.DocumentLocalItemGrossTotalWithoutGST
                                MRow("DocumentLocalItemDiscountTotalWithGST") = HCal.DocumentLocalItemDiscountTotalWithGST
                                MRow("DocumentLocalItemDiscountTotalWithoutGST") = HCal.DocumentLocalItemDiscountTotalWithoutGST
                                MRow("DocumentLocalItemTotalPrice") = HCal.DocumentLocalItemTotalPrice
                                MRow("DocumentLocalDiscountAmount") = HCal.DocumentLocalDiscountAmount
                                MRow("DocumentLocalNetAmount") = HCal.DocumentLocalNetAmount
                                MRow("DocumentLocalCentBalance") = HCal.DocumentLocalCentBalance
                                MRow("DocumentLocalFinalAmount") = HCal.DocumentLocalFinalAmount

                                ' The master is saved before the details. Neither save is in a
                                ' transaction, so a failure between them leaves the master and
                                ' details saved separately.
                                MAdapter.Update(tbCusInvoiceM)
                                DAdapter.Update(tbCusInvoiceD)

                                ' Posting happens once per master row, only after both tables have
                                ' been written back, so the procedure sees the recalculated
                                ' amounts.
                                Using Cmd2 As New SqlCommand("pfPostCusInvoice", paramLoggedConnection)
                                    Cmd2.CommandType = CommandType.StoredProcedure
                                    Cmd2.CommandTimeout = 600
                                    With Cmd2
                                        .Parameters.AddWithValue("@DocumentNumber", AcCusInvoiceMID)
                                        .ExecuteNonQuery()
                                        Application.DoEvents()
                                    End With
                                End Using
                            Next
                        End If
                        ' End Update Tax Amount After Create
                    End If
                Next
                Finally
                ' Runs on success or failure so the store is never left locked by this pass.
                DoLockGenerateInvoice("LAZADA", "N", SmartLazadaObject.AcLazadaStoreID, RowItem("AcCompanyID").ToString, paramLoggedConnection)
                End Try
                ' Advances past a store whose orders have all been handled.
                LazadaCount += 1
            End While
        End If
        Return returnText.ToString()
    End Function

    ''' <summary>
    ''' Files are read from a fixed folder under the application's startup path. Each sheet row
    ''' becomes one price/quantity API call for the store named in that row. The returned text
    ''' collects format errors, API error messages and file-move failures.
    ''' </summary>
    Function DoProcess_Sync_Lazada_Quantity_From_Excel(paramConnection As SqlClient.SqlConnection) As String
        Dim paramLoggedConnection As SqlClient.SqlConnection = paramConnection

        Dim SmartExcel As New SmartExcelLib()

        Dim SourceFolder As String = String.Format("{0}\{1}", Application.StartupPath, "Export Template\Marketplace\Lazada")
        Dim ErrorFolder As String = System.IO.Path.Combine(SourceFolder, "Error")
        Dim ProcessedFolder As String = System.IO.Path.Combine(SourceFolder, "Processed")

        ' Only .xlsx files directly in the folder are picked up; subfolders such as Error and
        ' Processed are not searched.
        Dim FilesInDirectory() As String = IO.Directory.GetFiles(SourceFolder, "*.xlsx", IO.SearchOption.TopDirectoryOnly)
        ' Sorting makes files run in path order, so when the same SKU appears in several files,
        ' the last file processed sets the final quantity.
        Array.Sort(FilesInDirectory)

        Dim ReturnMessageString As New StringBuilder()

        For Each filename As String In FilesInDirectory
            DoAddLog($"Processing file: {filename}...")

            SmartExcel.DoImportFile(filename, True)

            ' Only the first table of the imported dataset is checked and read.
            Dim ds As DataSet = SmartExcel.DatasetForProcessing

            ' All three columns must be present; one missing column sends the whole file to the
            ' Error folder without sending any row.
            If ds.Tables(0).Columns.IndexOf("AcLazadaStoreID") < 0 Or ds.Tables(0).Columns.IndexOf("LZD_SellerSKU") < 0 Or ds.Tables(0).Columns.IndexOf("LZD_Quantity") < 0 Then
                ReturnMessageString.AppendLine()
                ReturnMessageString.AppendLine($"Invalid File Format: {filename} {vbCrLf}{vbCrLf}Columns must exists for LazadaStoreID; SKU; Quantity")

                If Not System.IO.Directory.Exists(ErrorFolder) Then System.IO.Directory.CreateDirectory(ErrorFolder)

                Try
                    ' The move is a copy with overwrite followed by a delete. If the delete fails,
                    ' the file stays in the source folder and is picked up again on the next run.
                    IO.File.Copy(filename, System.IO.Path.Combine(ErrorFolder, IO.Path.GetFileName(filename)), True)
                    IO.File.Delete(filename)
                Catch ex As Exception
                    ReturnMessageString.AppendLine($"Failed to move file to {ErrorFolder}. {ex.Message}")
                End Try
            Else
                ' Rows are sent one at a time, and an API failure on one row does not stop the
                ' rows after it.
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim StoreID As String = dr("AcLazadaStoreID").ToString
                    Dim LZD_SellerSKU As String = dr("LZD_SellerSKU").ToString
                    Dim LZD_Quantity As String = dr("LZD_Quantity").ToString

                    Dim dt As New DataTable
                    ' The store is looked up again for every row. A store ID with no match is
                    ' skipped silently, with no message added.
                    Using da As New SqlDataAdapter("SELECT * FROM AcLazadaStore WHERE AcLazadaStoreID = @AcLazadaStoreID", paramLoggedConnection)
                        da.SelectCommand.Parameters.AddWithValue("AcLazadaStoreID", StoreID)
                        da.Fill(dt)
                        Application.DoEvents()
                    End Using

                    If dt.Rows.Count > 0 Then
                        Dim row As DataRow = dt.Rows(0)

                        Dim _StoreList As SmartLazadaOPStore = New SmartLazadaOPStore(row)
                        Dim _LazOPACC As SmartLazadaOPManager = New SmartLazadaOPManager(_StoreList)

                        ' Price and SalePrice are set to empty strings, so only the SKU and
                        ' quantity from the row carry values.
                        Dim Params As New SmartLazadaOP_ProductAPI_UpdatePriceQuantity With {
                            .SellerSku = LZD_SellerSKU,
                            .Quantity = LZD_Quantity,
                            .Price = String.Empty,
                            .SalePrice = String.Empty
                        }

                        Dim ErrorCode As String = String.Empty
                        Dim ErrorMsg As String = String.Empty

                        Dim ErrorList As SmartLazadaOP_ErrorResponse = Nothing

                        ' Only the message of the error response is reported; ErrorCode and
                        ' ErrorMsg are filled by the call but not used here.
                        If Not _LazOPACC.UpdatePriceQuantity(Params, ErrorList, ErrorCode, ErrorMsg) Then
                            ReturnMessageString.AppendLine(ErrorList.Message)
                        End If
                    End If
                Next

                ' The file counts as processed even when some rows failed or named unknown stores.
                If Not System.IO.Directory.Exists(ProcessedFolder) Then System.IO.Directory.CreateDirectory(ProcessedFolder)

                Try
                    IO.File.Copy(filename, System.IO.Path.Combine(ProcessedFolder, IO.Path.GetFileName(filename)), True)
                    IO.File.Delete(filename)
                Catch ex As Exception
                    ReturnMessageString.AppendLine(ex.Message)
                End Try
            End If

        Next

        ' The result is empty when every file had the required columns, every API call succeeded
        ' and every move worked.
        Return ReturnMessageString.ToString()

    End Function

End Class

' Generates customer invoices for completed marketplace orders, store by store, and returns a text
' report of the orders whose invoice could not be generated. Each active store with
' completed-order invoicing turned on gets a lock flag set, then a stored procedure supplies
' candidate orders inside a date window. Each order is invoiced in its own transaction, and
' progress is shown through the shared progress bar and label. When the company's GST country ID
' is "SGP", each new invoice is reloaded, its line and document totals are recomputed with the GST
' calculators, saved and posted. The store's lock flag is cleared when the store finishes or when
' an error escapes, and an escaping error then ends the whole run.
Imports System.Configuration
Imports DevExpress.Utils.Win
Imports DevExpress.Pdf.Native
Imports DevExpress.XtraWizard.ViewInfo.Buttons
Imports System.Net.Http

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Progress bar driven by the generation loop; it must be assigned before the method runs if
    ''' any store row qualifies, because it is reset after every store.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Label showing the current order and counter, then "Process Completed" after each store; it
    ''' has the same precondition as pbarMaster.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' paramConnection must already be open: commands call ExecuteNonQuery and BeginTransaction
    ''' directly on it. The result is one line per failed order, or an empty string when every order
    ''' succeeded.
    ''' </summary>
    Public Function DoProcess_Generate_Shopee_CusInvoice(ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim conn As SqlClient.SqlConnection = paramConnection
        Dim strSelectedCustomerID As String = String.Empty
        Dim strSelectedOrderID As String = String.Empty
        Dim strSelectedPrefix As String = String.Empty

        Dim dtShopeeStore As New DataTable
        ' Only stores that are active, have an ID and are set to generate invoices for completed
        ' orders are processed; an empty result returns an empty string at once.
        Using adpt As New SqlClient.SqlDataAdapter("SELECT * FROM AcShopeeStore WHERE IsActive = 'Y' AND AcShopeeStoreID IS NOT NULL AND IsGenerateCusInvoiceforCompleted = 'Y'", conn)
            adpt.Fill(dtShopeeStore)
            Application.DoEvents()
        End Using
        Dim intStoreCounter As Integer = 0

        Dim stbResult As New System.Text.StringBuilder

        Dim intStatusCount As Integer = 0
        Dim dtStatus As New DataTable
        ' Counts the order statuses marked for invoicing. If none are marked, no store generates
        ' anything, but each store still gets the progress reset and the unlock call.
        Using adpt As New SqlClient.SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcShopeeOrderStatus WHERE IsSelectedForInvoice = 'Y'", conn)
            adpt.Fill(dtStatus)
            Application.DoEvents()
        End Using
        ' The COUNT query yields a single row, so this loop just copies its value.
        For Each drStatus As DataRow In dtStatus.Rows
            intStatusCount = drStatus.Item("Result")
        Next

        'Process Start
        Do Until intStoreCounter >= dtShopeeStore.Rows.Count
            Dim drMasterStore As DataRow = dtShopeeStore.Rows(intStoreCounter)
            Dim newShopeeStore As New SmartShopeeOPStoreV2(drMasterStore)

            ' Generation runs only when at least one order status is selected for invoicing.
            If intStatusCount > 0 Then

                'Generate Customer Invoice (Draft State) For Completed Orders (Based On Setting Done By User In Master Store Form)
                Dim today As Date = Now.Date
                ' The window starts SHP_InvoiceGeneratedFromDays days back at midnight and ends at
                ' 23:59:59 today. For example, a setting of 7 covers the seven previous days plus
                ' all of today.
                Dim generate_date As Date = today.AddDays(Convert.ToInt32(drMasterStore.Item("SHP_InvoiceGeneratedFromDays") * -1))
                Dim dtLockGenerateInvoice As New DataTable
                ' Reads the store's lock flag. A row back means another run has marked this store
                ' as busy.
                Using icom As New SqlClient.SqlCommand("SELECT 1 AS Result FROM AcShopeeStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcShopeeStoreID = @AcShopeeStoreID AND AcCompanyID = @AcCompanyID", conn)
                    icom.CommandType = CommandType.Text
                    icom.CommandTimeout = 600
                    icom.Parameters.AddWithValue("@AcShopeeStoreID", newShopeeStore.AcShopeeStoreID)
                    icom.Parameters.AddWithValue("@AcCompanyID", drMasterStore.Item("AcCompanyID").ToString)
                    icom.ExecuteNonQuery()
                    Dim adpt As New SqlClient.SqlDataAdapter(icom)
                    adpt.Fill(dtLockGenerateInvoice)
                    Application.DoEvents()
                End Using
                ' A locked store is skipped without touching its flag or the progress controls, so
                ' the other run keeps ownership of the lock.
                If dtLockGenerateInvoice.Rows.Count > 0 Then
                    intStoreCounter += 1
                    Continue Do
                Else
                    ' Marks the store as locked before any work. The catch below and the normal
                    ' path after the Try both clear it again.
                    DoLockGenerateInvoice("SHOPEE", "Y", newShopeeStore.AcShopeeStoreID, drMasterStore.Item("AcCompanyID").ToString, conn)
                End If
                ' Any exception that escapes per-order handling clears the lock and is rethrown,
                ' so the run stops at this store.
                Try

                strSelectedPrefix = String.Empty
                ' Prefix choice: an empty setting or "ORDER_ID" gives an empty prefix. Any other
                ' setting uses SHP_CusInvoiceDocumentPrefix when it is not empty. For example, a
                ' setting "CUSTOM" with prefix "INV" passes "INV" to invoice generation.
                If Not IsDBNull(drMasterStore.Item("SHP_CusInvoicePrefixSetting").ToString) AndAlso drMasterStore.Item("SHP_CusInvoicePrefixSetting").ToString <> String.Empty Then
                    If drMasterStore.Item("SHP_CusInvoicePrefixSetting").ToString <> "ORDER_ID" Then
                        If Not IsDBNull(drMasterStore.Item("SHP_CusInvoiceDocumentPrefix").ToString) AndAlso drMasterStore.Item("SHP_CusInvoiceDocumentPrefix").ToString <> String.Empty Then
                            strSelectedPrefix = drMasterStore.Item("SHP_CusInvoiceDocumentPrefix").ToString
                        End If
                    Else
                        strSelectedPrefix = String.Empty
                    End If
                End If

                Dim dtGeneratedInvoice As New DataTable
                ' Returns the candidate orders for this company, store and date window. Each row
                ' is expected to carry SHP_OrderSN and CustomerID.
                Using gracc As New SqlClient.SqlCommand("pfMarketplaceShopeeGetUnmatchedOrders", conn)
                    gracc.CommandType = CommandType.StoredProcedure
                    gracc.CommandTimeout = 600
                    gracc.Parameters.AddWithValue("@AcCompanyID", drMasterStore.Item("AcCompanyID").ToString)
                    gracc.Parameters.AddWithValue("@AcShopeeStoreID", newShopeeStore.AcShopeeStoreID)
                    gracc.Parameters.AddWithValue("@OrderDateFrom", generate_date)
                    gracc.Parameters.AddWithValue("@OrderDateTo", New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59))
                    gracc.ExecuteNonQuery()
                    Dim adp As New SqlClient.SqlDataAdapter(gracc)
                    adp.Fill(dtGeneratedInvoice)
                    Application.DoEvents()
                End Using

                Dim strCompanyID As String = drMasterStore.Item("AcCompanyID").ToString
                ' The GST country depends only on the company, so it is looked up once per store
                ' and decides whether the "SGP" recalculation runs for each order.
                Dim strCountryID As String = SmartGST.Instance(conn).GSTCountryID(strCompanyID)

                Dim intTotalRecord As Integer = dtGeneratedInvoice.Rows.Count
                Dim intCurrentRecord As Integer = 0

                ' The bar's maximum counts every returned row, including rows skipped just below.
                ' With skipped rows, the bar stops short of the end before the post-store reset.
                pbarMaster.Properties.Maximum = intTotalRecord

                For Each drRow As DataRow In dtGeneratedInvoice.Rows
                    ' Rows missing either the order number or the customer cannot be invoiced.
                    ' They are skipped without advancing the progress counter.
                    If drRow.Item("SHP_OrderSN").ToString = String.Empty Or drRow.Item("CustomerID").ToString = String.Empty Then
                        Continue For
                    End If

                    strSelectedCustomerID = drRow.Item("CustomerID").ToString
                    strSelectedOrderID = drRow.Item("SHP_OrderSN").ToString

                    ' One transaction per order keeps a failure from undoing invoices already
                    ' generated for earlier orders.
                    Using dbtran As SqlClient.SqlTransaction = conn.BeginTransaction
                        Try
                            Using cmd As New SqlClient.SqlCommand("pfMarketplaceShopeeOrderGenerateCustomerInvoice", conn)
                                cmd.Transaction = dbtran
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.CommandTimeout = 600
                                With cmd.Parameters
                                    .AddWithValue("@OrderID", strSelectedOrderID)
                                    .AddWithValue("@AcCompanyID", drMasterStore.Item("AcCompanyID").ToString)
                                    .AddWithValue("@StoreID", newShopeeStore.AcShopeeStoreID)
                                    .AddWithValue("@CustomerID", strSelectedCustomerID)
                                    .AddWithValue("@AcDocumentDID", "2060")
                                    .AddWithValue("@Prefix", strSelectedPrefix)
                                End With
                                cmd.ExecuteNonQuery()
                            End Using
                            dbtran.Commit()
                        Catch ex As Exception
                            ' Only this order's work is undone. The error is recorded and the loop
                            ' moves on to the next order.
                            dbtran.Rollback()
                            ' Each failure adds one line naming the store, the order number and
                            ' the exception message. These lines form the method's return value.
                            stbResult.AppendLine(String.Format("Store ID: {0}, " & " Shopee Order: {1}, " & " Error: {2}.", newShopeeStore.AcShopeeStoreID, drRow.Item("SHP_OrderSN"), ex.Message))
                        End Try
                    End Using

                    ' Progress advances after the attempt whether it succeeded or failed, so the
                    ' counter reflects orders tried, not orders invoiced.
                    intCurrentRecord += 1
                    lblProgress.Text = String.Format("Generating Customer Invoice for Order ID: [{0}] [{1}/{2}]...", strSelectedOrderID, intCurrentRecord.ToString, intTotalRecord.ToString)
                    pbarMaster.Position = intCurrentRecord
                    Application.DoEvents()

                    'One Off Code - Start
                    If strCountryID.Equals("SGP") Then
                        ' The lookup and the recalculation below run outside the order's
                        ' transaction, after it has already committed or rolled back.
                        Dim strDocumentNo As String = String.Empty
                        Using cmdCheck As New SqlClient.SqlCommand("SELECT TOP 1 DocumentNo FROM AcDocumentMatchMarketPlace WHERE DocumentType = 'Customer Invoice' AND AcDocumentChannelOrderID = @AcDocumentChannelOrderID AND AcDocumentChannelID = 'SHOPEE'", conn)
                            cmdCheck.Parameters.AddWithValue("@AcDocumentChannelOrderID", strSelectedOrderID)
                            ' A missing match means no invoice was recorded for this order, for
                            ' example after a rollback. The rest of the block is then skipped via
                            ' Continue For.
                            If cmdCheck.ExecuteScalar IsNot Nothing Then
                                strDocumentNo = cmdCheck.ExecuteScalar.ToString
                            Else
                                strDocumentNo = ""
                                Continue For
                            End If
                        End Using

                        Dim dtCusInvoiceM As New DataTable("AcCusInvoiceM")
                        Dim dtCusInvoiceD As New DataTable("AcCusInvoiceD")

                        ' Master and detail rows are loaded by the matched document number used as
                        ' AcCusInvoiceMID. This lets both adapters write changes back with Update
                        ' later.
                        Dim cmdCusInvoiceM As New SqlClient.SqlCommand("SELECT * FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @AcCusInvoiceMID", conn)
                        cmdCusInvoiceM.Parameters.AddWithValue("AcCusInvoiceMID", strDocumentNo)
                        Dim daAcCusInvoiceM As New SqlClient.SqlDataAdapter
                        daAcCusInvoiceM.SelectCommand = cmdCusInvoiceM
                        ' The command builder derives the UPDATE statements from this adapter's
                        ' SELECT, so the later Update calls save edited rows without hand-written
                        ' SQL.
                        Dim cmBuilderAcCusInvoiceM As New SqlClient.SqlCommandBuilder(daAcCusInvoiceM)
                        daAcCusInvoiceM.Fill(dtCusInvoiceM)

                        Dim cmdCusInvoiceD As New SqlClient.SqlCommand("SELECT * FROM AcCusInvoiceD WHERE AcCusInvoiceMID = @AcCusInvoiceMID", conn)
                        cmdCusInvoiceD.Parameters.AddWithValue("AcCusInvoiceMID", strDocumentNo)
                        Dim daAcCusInvoiceD As New SqlClient.SqlDataAdapter
                        daAcCusInvoiceD.SelectCommand = cmdCusInvoiceD
                        Dim cmBuilderAcCusInvoiceD As New SqlClient.SqlCommandBuilder(daAcCusInvoiceD)
                        daAcCusInvoiceD.Fill(dtCusInvoiceD)

                        ' Detail lines must be recomputed before the master calculator runs,
                        ' because it reads the updated dtCusInvoiceD to build the document totals.
                        For Each drCusInvoiceM As DataRow In dtCusInvoiceM.Rows
                            For Each drCusInvoiceD As DataRow In dtCusInvoiceD.Rows
                                Dim strItemTaxID As String = drCusInvoiceD.Item("AcTaxID").ToString
                                ' The GST rate is taken for each line's tax code as of the
                                ' invoice's DocumentDate, not today. An invoice therefore keeps
                                ' the rate that applied when it was dated.
                                Dim decItemGSTPercent As Decimal = SmartGST.Instance(conn).TaxPercent(strItemTaxID, Convert.ToDateTime(drCusInvoiceM.Item("DocumentDate")))

                                drCusInvoiceD.Item("ItemGSTPercent") = decItemGSTPercent

                                Dim decItemUnitPriceInput As Decimal = Convert.ToDecimal(drCusInvoiceD.Item("ItemUnitPriceInput"))
                                Dim decItemQuantity As Decimal = Convert.ToDecimal(drCusInvoiceD.Item("ItemQuantity"))
                                Dim strItemDiscountType As String = drCusInvoiceD.Item("ItemDiscountType").ToString
                                Dim decItemCurrencyRate As Decimal = Convert.ToDecimal(drCusInvoiceD.Item("ItemCurrencyRate"))
                                Dim isGST_Inclusive_By_User As Boolean = drCusInvoiceD.Item("ItemIsGSTInclusive").ToString.Equals("Y")

                                ' Rebuilds the line from its stored price, quantity, discount
                                ' type, currency rate and GST switches. Only the unit price
                                ' without GST is written back from it.
                                Dim item_calculator As SmartCusInvoiceDetailCalculator = New SmartCusInvoiceDetailCalculator(decItemUnitPriceInput, decItemQuantity, strItemDiscountType, decItemCurrencyRate, drCusInvoiceM.Item("IsEnableGST").ToString.Equals("Y"), isGST_Inclusive_By_User, decItemGSTPercent, drCusInvoiceM.Item("IsEnableSLT").ToString.Equals("Y"), drCusInvoiceM.Item("IsEnableSVT").ToString.Equals("Y"), "")
                                drCusInvoiceD.Item("ItemUnitPriceWithoutGST") = item_calculator.ItemUnitPriceWithoutGST
                            Next

                            Dim strDocumentDiscountType As String = drCusInvoiceM.Item("DocumentDiscountType").ToString
                            Dim decDocumentCurrencyRate As Decimal = Convert.ToDecimal(drCusInvoiceM.Item("CurrencyRate"))

                            Dim isRoundToCent As Boolean = drCusInvoiceM.Item("IsRoundCent").ToString.Equals("Y")
                            ' Totals are computed from all detail lines of this invoice using the
                            ' document discount type, currency rate, GST, SLT and SVT switches and
                            ' the round-to-cent setting.
                            Dim master_calculator As SmartCusInvoiceMasterCalculator = New SmartCusInvoiceMasterCalculator(dtCusInvoiceD, strDocumentDiscountType, decDocumentCurrencyRate, drCusInvoiceM.Item("IsEnableGST").ToString.Equals("Y"), drCusInvoiceM.Item("IsEnableSLT").ToString.Equals("Y"), drCusInvoiceM.Item("IsEnableSVT").ToString.Equals("Y"), True, isRoundToCent)

                            ' Every master total column, in document and local currency, is
                            ' overwritten from the calculator. This keeps the header consistent
                            ' with the recomputed lines.
                            drCusInvoiceM.Item("DocumentItemGrossTotal") = master_calculator.DocumentItemGrossTotal
                            drCusInvoiceM.Item("DocumentItemDiscountTotal") = master_calculator.DocumentItemDiscountTotal
                            drCusInvoiceM.Item("DocumentItemTotalPrice") = master_calculator.DocumentItemTotalPrice
                            drCusInvoiceM.Item("DocumentDiscountType") = master_calculator.DocumentDiscountType
                            drCusInvoiceM.Item("DocumentDiscountAmount") = master_calculator.DocumentDiscountAmount
                            drCusInvoiceM.Item("DocumentNetAmount") = master_calculator.DocumentNetAmount
                            drCusInvoiceM.Item("DocumentCentBalance") = master_calculator.DocumentCentBalance
                            drCusInvoiceM.Item("DocumentFinalAmount") = master_calculator.DocumentFinalAmount

                            drCusInvoiceM.Item("DocumentItemGrossTotalWithGST") = master_calculator.DocumentItemGrossTotalWithGST
                            drCusInvoiceM.Item("DocumentItemGrossTotalWithoutGST") = master_calculator.DocumentItemGrossTotalWithoutGST
                            drCusInvoiceM.Item("DocumentItemDiscountAmountWithGST") = master_calculator.DocumentItemDiscountAmountWithGST
                            drCusInvoiceM.Item("DocumentItemDiscountAmountWithoutGST") = master_calculator.DocumentItemDiscountAmountWithoutGST
                            drCusInvoiceM.Item("DocumentItemTotalPriceWithGST") = master_calculator.DocumentItemTotalPriceWithGST
                            drCusInvoiceM.Item("DocumentItemTotalPriceWithoutGST") = master_calculator.DocumentItemTotalPriceWithoutGST
                            drCusInvoiceM.Item("DocumentItemGSTAmount") = master_calculator.DocumentItemGSTAmount
                            drCusInvoiceM.Item("DocumentItemLocalGSTAmount") = master_calculator.DocumentItemLocalGSTAmount

                            drCusInvoiceM.Item("DocumentLocalItemGrossTotal") = master_calculator.DocumentLocalItemGrossTotal
                            drCusInvoiceM.Item("DocumentLocalItemGrossTotalWithGST") = master_calculator.DocumentLocalItemGrossTotalWithGST
                            drCusInvoiceM.Item("DocumentLocalItemGrossTotalWithoutGST") = master_calculator.DocumentLocalItemGrossTotalWithoutGST
                            drCusInvoiceM.Item("DocumentLocalItemDiscountTotalWithGST") = master_calculator.DocumentLocalItemDiscountTotalWithGST
                            drCusInvoiceM.Item("DocumentLocalItemDiscountTotalWithoutGST") = master_calculator.DocumentLocalItemDiscountTotalWithoutGST
                            drCusInvoiceM.Item("DocumentLocalItemTotalPrice") = master_calculator.DocumentLocalItemTotalPrice

                            drCusInvoiceM.Item("DocumentLocalDiscountAmount") = master_calculator.DocumentLocalDiscountAmount
                            drCusInvoiceM.Item("DocumentLocalNetAmount") = master_calculator.DocumentLocalNetAmount
                            drCusInvoiceM.Item("DocumentLocalCentBalance") = master_calculator.DocumentLocalCentBalance
                            drCusInvoiceM.Item("DocumentLocalFinalAmount") = master_calculator.DocumentLocalFinalAmount

                            ' Master and detail are saved separately without a transaction. A
                            ' failure between these calls or during posting is not caught here, so
                            ' it ends the whole run once the store has been unlocked.
                            daAcCusInvoiceM.Update(dtCusInvoiceM)
                            daAcCusInvoiceD.Update(dtCusInvoiceD)

                            ' Posting runs only after both tables are saved, so it works from the
                            ' recalculated amounts.
                            Using cmd As New SqlClient.SqlCommand("pfPostCusInvoice", conn)
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.CommandTimeout = 600
                                With cmd
                                    .Parameters.AddWithValue("@DocumentNumber", strDocumentNo)
                                End With
                                cmd.ExecuteNonQuery()
                                Application.DoEvents()
                            End Using

                        Next
                    End If
                    'One Off Code - End

                Next
                Catch
                    ' Clears this store's lock before the exception leaves the method. Without it,
                    ' the store would stay locked and later runs would skip it.
                    DoLockGenerateInvoice("SHOPEE", "N", newShopeeStore.AcShopeeStoreID, drMasterStore.Item("AcCompanyID").ToString, conn)
                    Throw
                End Try
            End If

            ' The bar is forced to full after each store, even when more stores follow. The next
            ' store's run sets the maximum again.
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100

            lblProgress.Text = "Process Completed"
            Application.DoEvents()

            ' Normal-path unlock. It also runs for stores that were never locked because no status
            ' was selected, which only writes "N" again.
            DoLockGenerateInvoice("SHOPEE", "N", newShopeeStore.AcShopeeStoreID, drMasterStore.Item("AcCompanyID").ToString, conn)

            ' The counter advances here and at the locked-store skip; every other path leaves by
            ' exception.
            intStoreCounter += 1
        Loop 'Loop for ShopeeStore
        'Process End

        Return stbResult.ToString
    End Function

End Class

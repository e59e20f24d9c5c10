' Generates sales orders from CalteVan ERP marketplace orders for every active store flagged for
' it, and runs only when at least one order status row is marked for invoicing. Each store is
' locked, its unmatched orders within a lookback window are turned into sales orders by a stored
' procedure, and then the store is unlocked. For companies whose GST country is SGP, each
' generated sales order is also reloaded, its line GST and document totals are recalculated, and
' it is saved and posted. Progress is reported through pbarMaster and lblProgress, with
' Application.DoEvents keeping the UI responsive.
Imports System.Data.SqlClient
Imports Atp.Ftp
Imports Atp.Ftp.Client
Imports Atp.Ftp.Drivers.SystemNetFtp
Imports System.Text
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports CsvHelper
Imports DevExpress.Spreadsheet
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Export
Imports DevExpress.XtraEditors
Imports SmartEInvoiceRestClient.Requests
Imports System.ComponentModel.DataAnnotations.Schema
Imports ValbeRo.SmartEInvoiceModel

Partial Public Class SmartSyncManager


    ''' <summary>
    ''' The connection must already be open, because ExecuteNonQuery and ExecuteScalar are called on
    ''' it directly. The result is whatever str_ListSalesOrder holds when the store loop ends.
    ''' </summary>
    Public Function DoProcess_Generate_CalteVanERP_SalesOrder(paramConnection As SqlClient.SqlConnection) As String
        Dim DocumentNo As String = String.Empty
        Dim CustomerID As String = String.Empty
        Dim strCusInvoicePrefix As String = String.Empty
        Dim dt As New DataTable
        ' Eligible stores are read once into dt, and the While loop below walks this snapshot by
        ' index.
        Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND (IsGenerateSalesOrder = 'Y')", paramConnection)
            da.Fill(dt)
            Application.DoEvents()
        End Using
        Dim i As Integer = 0
        Dim str_ListSalesOrder As New StringBuilder
        Dim iCount As Integer = 0
        Dim dtStatus As New DataTable
        ' COUNT(*) returns exactly one row, so the loop below just copies that single value into
        ' iCount.
        Using da As New SqlClient.SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcCalteVanERPOrderStatus WHERE IsSelectedForInvoice = 'Y'", paramConnection)
            da.Fill(dtStatus)
            Application.DoEvents()
        End Using
        For Each dr As DataRow In dtStatus.Rows
            iCount = CType(dr("Result"), Integer)
        Next
        ' With no status rows selected for invoice, no store is touched, but the progress bar is
        ' still set to completed at the end.
        If iCount > 0 Then
            While i < dt.Rows.Count
                Dim dr As DataRow = dt.Rows(i)
                Dim objCalteVanERPStore As New SmartCalteVanERPStore(dr)
                ' The lookback setting is negated to give a day offset. For example, a setting of
                ' 7 gives iDate = -7, so OrderDateFrom is midnight seven days ago, and with
                ' OrderDateTo below the window spans eight calendar days.
                Dim iDate As Integer = Convert.ToInt32(dr("SGE_SalesOrderGeneratedFromDays") * (-1))
                Dim OrderDateFrom As Date = Now.Date.AddDays(iDate)
                Dim dtQueueLock As New DataTable
                ' A row comes back only if this store and company already have
                ' IsLockGenerateCusInvoice = 'Y'.
                Using cmd As New SqlClient.SqlCommand("SELECT 1 AS Result FROM AcCalteVanERPStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcCalteVanERPStoreID = @AcCalteVanERPStoreID AND AcCompanyID = @AcCompanyID", paramConnection)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = 600
                    cmd.Parameters.AddWithValue("@AcCalteVanERPStoreID", objCalteVanERPStore.AcCalteVanERPStoreID)
                    cmd.Parameters.AddWithValue("@AcCompanyID", dr("AcCompanyID").ToString)
                    cmd.ExecuteNonQuery()
                    Dim da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(dtQueueLock)
                    Application.DoEvents()
                End Using
                ' i must be advanced before Continue While; otherwise the loop would re-read the
                ' same locked store forever.
                If dtQueueLock.Rows.Count > 0 Then '---Skip this record if another user is generate the sales order
                    i = i + 1
                    Continue While
                Else
                    ' Setting the lock to 'Y' makes other runs skip this store until it is reset
                    ' to 'N' after all its orders are processed.
                    DoLockGenerateInvoice("CALTEVAN_ERP", "Y", objCalteVanERPStore.AcCalteVanERPStoreID, dr("AcCompanyID").ToString, paramConnection)
                End If
                ' Reset per store so a prefix from the previous store cannot leak into this one.
                strCusInvoicePrefix = String.Empty
                ' Prefix rule: a setting of ORDER_ID gives an empty prefix, any other non-empty
                ' setting uses SGE_SalesOrderDocumentPrefix when that is non-empty, and an empty
                ' setting leaves it empty. For example, setting "DOC" with prefix "SO-" yields
                ' "SO-".
                If IsDBNull(dr("SGE_CusInvoicePrefixSetting").ToString) = False AndAlso dr("SGE_CusInvoicePrefixSetting").ToString <> String.Empty Then
                    Select Case dr("SGE_CusInvoicePrefixSetting").ToString
                        Case "ORDER_ID"
                            strCusInvoicePrefix = String.Empty
                        Case Else
                            If IsDBNull(dr("SGE_SalesOrderDocumentPrefix").ToString) = False AndAlso dr("SGE_SalesOrderDocumentPrefix").ToString <> String.Empty Then
                                strCusInvoicePrefix = dr("SGE_SalesOrderDocumentPrefix").ToString
                            End If
                    End Select
                End If
                Dim dt_SalesOrder As New DataTable
                ' Fetches the store's orders in the date window that the procedure reports as
                ' unmatched; each row supplies SGE_Order_ID and CustomerID.
                Using cmd As New SqlClient.SqlCommand("pfMarketplaceCalteVanERPGetUnmatchedOrders", paramConnection)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600
                    cmd.Parameters.AddWithValue("@AcCompanyID", dr("AcCompanyID").ToString)
                    cmd.Parameters.AddWithValue("@AcCalteVanERPStoreID", objCalteVanERPStore.AcCalteVanERPStoreID)
                    cmd.Parameters.AddWithValue("@OrderDateFrom", OrderDateFrom)
                    ' Ending at 23:59:59 today includes orders placed at any time on the current
                    ' day.
                    cmd.Parameters.AddWithValue("@OrderDateTo", New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59))
                    cmd.ExecuteNonQuery()
                    Dim da As New SqlClient.SqlDataAdapter(cmd)
                    da.Fill(dt_SalesOrder)
                    Application.DoEvents()
                End Using
                Dim recordCount As Integer = dt_SalesOrder.Rows.Count
                Dim j As Integer = 0
                ' The maximum is the full row count, but j advances only for rows with both IDs,
                ' so the bar can stop short of the maximum when rows are skipped.
                pbarMaster.Properties.Maximum = recordCount

                Dim strCID As String = dr("AcCompanyID").ToString
                ' The GST country is looked up once per store's company and decides below whether
                ' generated orders are recalculated.
                Dim strCountry As String = SmartGST.Instance(paramConnection).GSTCountryID(strCID)

                For Each row As DataRow In dt_SalesOrder.Rows
                    ' Rows lacking an order ID or a customer ID are skipped entirely and are not
                    ' counted in the progress.
                    If row("SGE_Order_ID").ToString <> String.Empty And row("CustomerID").ToString <> String.Empty Then
                        CustomerID = row("CustomerID").ToString
                        DocumentNo = row("SGE_Order_ID").ToString
                        j = j + 1
                        lblProgress.Text = $"Generating Sales Order for Order ID: [{DocumentNo}] [{j.ToString}/{recordCount.ToString}]..."
                        pbarMaster.Position = j
                        Application.DoEvents()

                        ' Creates the sales order for this marketplace order, passing the store's
                        ' prefix chosen above.
                        Using cmd As New SqlClient.SqlCommand("pfMarketplaceCalteVanERPOrderGenerateSalesOrder", paramConnection)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = 600
                            cmd.Parameters.AddWithValue("@OrderID", DocumentNo)
                            cmd.Parameters.AddWithValue("@AcCompanyID", dr("AcCompanyID").ToString)
                            cmd.Parameters.AddWithValue("@StoreID", objCalteVanERPStore.AcCalteVanERPStoreID)
                            cmd.Parameters.AddWithValue("@CustomerID", CustomerID)
                            cmd.Parameters.AddWithValue("@AcDocumentDID", "2020")
                            cmd.Parameters.AddWithValue("@Prefix", strCusInvoicePrefix)
                            cmd.ExecuteNonQuery()
                        End Using

                        ' The recalculation and posting below apply only when the company's GST
                        ' country is SGP.
                        If strCountry.Equals("SGP") Then

                            Dim SalesOrder_VIOS As String = String.Empty

                            Dim dt_CheckExist As New DataTable
                            ' Looks up the sales order number recorded for this marketplace order.
                            ' If none exists, Continue For moves on to the next order without
                            ' recalculating or posting.
                            Using cmd As New SqlClient.SqlCommand("SELECT TOP 1 DocumentNo FROM AcDocumentMatchMarketPlace WHERE DocumentType = 'Sales Order' AND AcDocumentChannelOrderID = @AcDocumentChannelOrderID AND AcDocumentChannelID = 'CALTEVAN_ERP'", paramConnection)
                                cmd.Parameters.AddWithValue("@AcDocumentChannelOrderID", DocumentNo)
                                If cmd.ExecuteScalar IsNot Nothing Then
                                    SalesOrder_VIOS = cmd.ExecuteScalar.ToString()
                                Else
                                    SalesOrder_VIOS = ""
                                    Continue For
                                End If
                            End Using

                            Dim dtMaster As DataTable = New DataTable("AcCusSalesOrderM")
                            Dim dtDetail As DataTable = New DataTable("AcCusSalesOrderD")
                            Dim command_M As SqlCommand
                            Dim adapter_M As SqlDataAdapter
                            ' The SqlCommandBuilder attached to each adapter derives the UPDATE
                            ' commands used by adapter_M.Update and adapter_D.Update from these
                            ' SELECT * queries.
                            command_M = New SqlCommand("SELECT * FROM AcCusSalesOrderM WHERE AcCusSalesOrderMID = @AcCusSalesOrderMID", paramConnection)
                            command_M.Parameters.AddWithValue("AcCusSalesOrderMID", SalesOrder_VIOS)
                            adapter_M = New SqlDataAdapter()
                            adapter_M.SelectCommand = command_M
                            Dim builder_M As SqlCommandBuilder = New SqlCommandBuilder(adapter_M)
                            adapter_M.Fill(dtMaster)

                            Dim command_D As SqlCommand
                            Dim adapter_D As SqlDataAdapter
                            command_D = New SqlCommand("SELECT * FROM AcCusSalesOrderD WHERE AcCusSalesOrderMID = @AcCusSalesOrderMID", paramConnection)
                            command_D.Parameters.AddWithValue("AcCusSalesOrderMID", SalesOrder_VIOS)
                            adapter_D = New SqlDataAdapter()
                            adapter_D.SelectCommand = command_D
                            Dim builder_D As SqlCommandBuilder = New SqlCommandBuilder(adapter_D)
                            adapter_D.Fill(dtDetail)

                            For Each mrow As DataRow In dtMaster.Rows

                                ' Each detail line gets its GST percent from its tax ID as of the
                                ' document date, and its unit price without GST is then recomputed
                                ' from that percent.
                                For Each drow As DataRow In dtDetail.Rows

                                    'update line item gst
                                    Dim strGSTID As String = drow("AcTaxID").ToString()
                                    Dim GSTPercent As Decimal = SmartGST.Instance(paramConnection).TaxPercent(strGSTID, Convert.ToDateTime(mrow("DocumentDate")))
                                    drow("ItemGSTPercent") = GSTPercent

                                    Dim dItemUnitPriceInput As Decimal = Convert.ToDecimal(drow("ItemUnitPriceInput"))
                                    Dim dItemQuantity As Decimal = Convert.ToDecimal(drow("ItemQuantity"))
                                    Dim strItemDiscountType As String = drow("ItemDiscountType").ToString()
                                    Dim dItemCurrencyRate As Decimal = Convert.ToDecimal(drow("ItemCurrencyRate"))
                                    Dim bItemIsGSTInclusive As Boolean = drow("ItemIsGSTInclusive").ToString().Equals("Y")

                                    ' Discount type, currency rate, GST inclusiveness and the
                                    ' GST/SLT/SVT switches come from the line and master rows, so
                                    ' the line result follows the document's tax settings.
                                    Dim calItem As New SmartCusInvoiceDetailCalculator(dItemUnitPriceInput, dItemQuantity, strItemDiscountType, dItemCurrencyRate, mrow("IsEnableGST").ToString().Equals("Y"), bItemIsGSTInclusive, GSTPercent, mrow("IsEnableSLT").ToString().Equals("Y"), mrow("IsEnableSVT").ToString().Equals("Y"), "")

                                    drow("ItemUnitPriceWithoutGST") = calItem.ItemUnitPriceWithoutGST

                                Next

                                Dim strDocumentDiscountType As String = mrow("DocumentDiscountType").ToString()
                                Dim dCurrencyRate As Decimal = Convert.ToDecimal(mrow("CurrencyRate"))
                                Dim bIsRoundCent As Boolean = mrow("IsRoundCent").ToString().Equals("Y")

                                ' This must run after the detail loop, because the master
                                ' calculator totals dtDetail using the GST percents and prices
                                ' just written into it.
                                Dim m As New SmartCusInvoiceMasterCalculator(dtDetail, strDocumentDiscountType, dCurrencyRate, mrow("IsEnableGST").ToString.Equals("Y"), mrow("IsEnableSLT").ToString.Equals("Y"), mrow("IsEnableSVT").ToString.Equals("Y"), True, bIsRoundCent)

                                ' Document-currency totals are copied back onto the master row.
                                mrow("DocumentItemGrossTotal") = m.DocumentItemGrossTotal
                                mrow("DocumentItemDiscountTotal") = m.DocumentItemDiscountTotal
                                mrow("DocumentItemTotalPrice") = m.DocumentItemTotalPrice
                                mrow("DocumentDiscountType") = m.DocumentDiscountType
                                mrow("DocumentDiscountAmount") = m.DocumentDiscountAmount
                                mrow("DocumentNetAmount") = m.DocumentNetAmount
                                mrow("DocumentCentBalance") = m.DocumentCentBalance
                                mrow("DocumentFinalAmount") = m.DocumentFinalAmount

                                ' GST-split and local-currency totals are copied the same way, so
                                ' the saved master matches the recalculated lines.
                                mrow("DocumentItemGrossTotalWithGST") = m.DocumentItemGrossTotalWithGST
                                mrow("DocumentItemGrossTotalWithoutGST") = m.DocumentItemGrossTotalWithoutGST
                                mrow("DocumentItemDiscountAmountWithGST") = m.DocumentItemDiscountAmountWithGST
                                mrow("DocumentItemDiscountAmountWithoutGST") = m.DocumentItemDiscountAmountWithoutGST
                                mrow("DocumentItemTotalPriceWithGST") = m.DocumentItemTotalPriceWithGST
                                mrow("DocumentItemTotalPriceWithoutGST") = m.DocumentItemTotalPriceWithoutGST
                                mrow("DocumentItemGSTAmount") = m.DocumentItemGSTAmount
                                mrow("DocumentItemLocalGSTAmount") = m.DocumentItemLocalGSTAmount
                                mrow("DocumentLocalItemGrossTotal") = m.DocumentLocalItemGrossTotal
                                mrow("DocumentLocalItemGrossTotalWithGST") = m.DocumentLocalItemGrossTotalWithGST
                                mrow("DocumentLocalItemGrossTotalWithoutGST") = m.DocumentLocalItemGrossTotalWithoutGST
                                mrow("DocumentLocalItemDiscountTotalWithGST") = m.DocumentLocalItemDiscountTotalWithGST
                                mrow("DocumentLocalItemDiscountTotalWithoutGST") = m.DocumentLocalItemDiscountTotalWithoutGST
                                mrow("DocumentLocalItemTotalPrice") = m.DocumentLocalItemTotalPrice
                                mrow("DocumentLocalDiscountAmount") = m.DocumentLocalDiscountAmount
                                mrow("DocumentLocalNetAmount") = m.DocumentLocalNetAmount
                                mrow("DocumentLocalCentBalance") = m.DocumentLocalCentBalance
                                mrow("DocumentLocalFinalAmount") = m.DocumentLocalFinalAmount

                                ' Both tables are written back through their command builders, so
                                ' only modified rows are updated, master first and then detail.
                                adapter_M.Update(dtMaster)
                                adapter_D.Update(dtDetail)

                                ' The sales order is posted only after its recalculated totals
                                ' have been saved.
                                Using cmd As New SqlClient.SqlCommand("pfPostCusSalesOrder", paramConnection)
                                    cmd.CommandType = CommandType.StoredProcedure
                                    cmd.CommandTimeout = 600
                                    With cmd
                                        .Parameters.AddWithValue("@DocumentNumber", SalesOrder_VIOS)
                                        .ExecuteNonQuery()
                                    End With
                                    Application.DoEvents()
                                End Using

                            Next

                        End If

                    End If
                Next

                ' Releases the store lock taken before processing. Locked stores skipped earlier
                ' never reach this line, so a lock held elsewhere is left alone.
                DoLockGenerateInvoice("CALTEVAN_ERP", "N", objCalteVanERPStore.AcCalteVanERPStoreID, dr("AcCompanyID").ToString, paramConnection)
                i = i + 1
            End While
        End If
        ' The completed state is shown whether or not any store was processed.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()
        Return str_ListSalesOrder.ToString
    End Function

End Class

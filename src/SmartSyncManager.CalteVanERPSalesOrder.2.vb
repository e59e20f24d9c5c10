' Generates customer sales orders from CalteVan ERP marketplace orders, one store at a time, on
' one shared open SqlConnection. It first reads the active stores flagged for sales-order
' generation, and does any work only when at least one order status row is selected for invoice.
' For each store that is not locked, it calls DoLockGenerateInvoice with "Y", works out a document
' prefix, fetches unmatched orders for a date window and runs a generation stored procedure per
' order. When the company's GST country ID is "SGP", each generated sales order is reloaded, its
' amounts are recalculated through SmartGST and the invoice calculators, and it is saved back and
' posted. pbarMaster and lblProgress report progress, and DoLockGenerateInvoice is called with "N"
' once a store's orders are finished.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class SmartSyncManager
    ''' <summary>
    ''' Its Maximum is reset for each store to that store's order count, and it is set to 100 at the
    ''' end of the run.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Shows the current order ID with a running count, and "Process Completed" when the run ends.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' Creates sales orders from unmatched CalteVan ERP orders for every active store flagged to
    ''' generate them. The connection must already be open, because commands are executed on it
    ''' directly, and pbarMaster and lblProgress must be set before the call.
    ''' </summary>
    Public Function DoProcess_Generate_CalteVanERP_SalesOrder(ByVal paramConnection As SqlConnection) As String
        Dim connection As SqlConnection = paramConnection
        Dim execStatus As String = String.Empty
        Dim returnStatus As String = String.Empty
        Dim documentPrefix As String = String.Empty

        Dim dtStoreList As New DataTable

        ' Only stores with IsActive = 'Y', IsGenerateSalesOrder = 'Y' and a non-null store ID are
        ' processed, in the order the query returns them.
        Using sqlDa As New SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND (IsGenerateSalesOrder = 'Y')", connection)
            sqlDa.Fill(dtStoreList)
            Application.DoEvents()
        End Using

        Dim intStoreCount As Integer = 0

        Dim strCusInvoiceStatus As StringBuilder = New StringBuilder()
        Dim cusInvoiceCount As Integer = 0

        Dim dtCheckCalteVanERPOrder As New DataTable

        ' COUNT(*) yields a single row, so the loop below reads one value. A count of zero skips
        ' every store.
        Using sqlDa As New SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcCalteVanERPOrderStatus WHERE IsSelectedForInvoice = 'Y'", connection)
            sqlDa.Fill(dtCheckCalteVanERPOrder)
            Application.DoEvents()
        End Using

        For Each dr2 As DataRow In dtCheckCalteVanERPOrder.Rows
            cusInvoiceCount = dr2.Item("Result")
        Next

        If cusInvoiceCount > 0 Then
            ' The counter is advanced in both the locked and the unlocked branch. Without either
            ' increment the loop would never end.
            Do Until intStoreCount >= dtStoreList.Rows.Count
                Dim drStore As DataRow
                drStore = dtStoreList.Rows(intStoreCount)

                Dim SmartMPStore As New SmartCalteVanERPStore(drStore)

                ' Negates the store's look-back setting to get a day offset. For example, a
                ' setting of 7 gives -7, so orders are fetched from seven days before today.
                Dim intExcludeDay As Integer = Convert.ToInt32(drStore("SGE_SalesOrderGeneratedFromDays") * -1)

                ' Now.Date starts at midnight, so the window begins at 00:00 on that earlier day.
                Dim dateOrderFrom As Date = Now.Date.AddDays(intExcludeDay)

                'Check Lock Generate Invoice
                Dim dtCheckLockGenerateInv As New DataTable
                ' A row comes back only when this store and company have IsLockGenerateCusInvoice
                ' = 'Y'. Any row at all makes the store be skipped.
                Using sqlChkLockCmd As New SqlCommand("SELECT 1 AS Result FROM AcCalteVanERPStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcCalteVanERPStoreID = @AcCalteVanERPStoreID AND AcCompanyID = @AcCompanyID", connection)
                    sqlChkLockCmd.CommandType = CommandType.Text
                    sqlChkLockCmd.CommandTimeout = 600

                    sqlChkLockCmd.Parameters.AddWithValue("@AcCalteVanERPStoreID", SmartMPStore.AcCalteVanERPStoreID)
                    sqlChkLockCmd.Parameters.AddWithValue("@AcCompanyID", drStore("AcCompanyID").ToString)

                    sqlChkLockCmd.ExecuteNonQuery()
                    Dim sdaInvM1 As New SqlDataAdapter(sqlChkLockCmd)
                    sdaInvM1.Fill(dtCheckLockGenerateInv)
                    Application.DoEvents()
                End Using

                ' A skipped store is not handled again later in this run, because the counter
                ' simply moves on to the next store.
                If dtCheckLockGenerateInv.Rows.Count > 0 Then
                    'Skip Generate

                    intStoreCount += 1
                Else
                    'Lock Generate
                    DoLockGenerateInvoice("CALTEVAN_ERP", "Y", SmartMPStore.AcCalteVanERPStoreID, drStore("AcCompanyID").ToString, connection)
                    ' Reset for each store so that one store's prefix never carries over to the
                    ' next.
                    documentPrefix = String.Empty

                    ' The store's SGE_SalesOrderDocumentPrefix is used only when
                    ' SGE_CusInvoicePrefixSetting is non-empty and not "ORDER_ID". In every other
                    ' case the prefix stays empty; for example, "ORDER_ID" gives "".
                    If Not IsDBNull(drStore("SGE_CusInvoicePrefixSetting").ToString) Then
                        If Not drStore("SGE_CusInvoicePrefixSetting").ToString = String.Empty Then
                            If Not drStore("SGE_CusInvoicePrefixSetting").ToString = "ORDER_ID" Then
                                If Not IsDBNull(drStore("SGE_SalesOrderDocumentPrefix").ToString) Then
                                    If Not drStore("SGE_SalesOrderDocumentPrefix").ToString = String.Empty Then
                                        documentPrefix = drStore("SGE_SalesOrderDocumentPrefix").ToString
                                    End If
                                End If
                            Else
                                documentPrefix = String.Empty
                            End If
                        End If
                    End If

                    Dim dtCalteVanERPConfirmedOrder As New DataTable

                    ' Returns the store's unmatched orders between dateOrderFrom and the end of
                    ' today. Their rows supply SGE_Order_ID and CustomerID for the loop below.
                    Using sqlOrderCmd As New SqlCommand("pfMarketplaceCalteVanERPGetUnmatchedOrders", connection)
                        sqlOrderCmd.CommandType = CommandType.StoredProcedure
                        sqlOrderCmd.CommandTimeout = 600

                        sqlOrderCmd.Parameters.AddWithValue("@AcCompanyID", drStore("AcCompanyID").ToString)
                        sqlOrderCmd.Parameters.AddWithValue("@AcCalteVanERPStoreID", SmartMPStore.AcCalteVanERPStoreID)
                        sqlOrderCmd.Parameters.AddWithValue("@OrderDateFrom", dateOrderFrom)
                        ' Ends the window at 23:59:59 today, so orders placed later today are
                        ' included.
                        sqlOrderCmd.Parameters.AddWithValue("@OrderDateTo", New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59))

                        sqlOrderCmd.ExecuteNonQuery()
                        Dim sqlDa As New SqlDataAdapter(sqlOrderCmd)
                        sqlDa.Fill(dtCalteVanERPConfirmedOrder)
                        Application.DoEvents()
                    End Using

                    ' Counts every returned row, but the step counter only advances for rows that
                    ' carry both an order ID and a customer ID.
                    Dim intTotalStep = dtCalteVanERPConfirmedOrder.Rows.Count
                    Dim intCurrentStep As Integer = 0

                    pbarMaster.Properties.Maximum = intTotalStep

                    Dim strCompanyID As String = drStore("AcCompanyID").ToString
                    ' Looked up once per store. It decides below whether generated orders are
                    ' recalculated and posted.
                    Dim strCompanyCountryID As String = SmartGST.Instance(connection).GSTCountryID(strCompanyID)

                    For Each drConfirmedOrder As DataRow In dtCalteVanERPConfirmedOrder.Rows
                        ' Rows missing either the order ID or the customer ID are passed over
                        ' without calling the generation procedure.
                        If drConfirmedOrder("SGE_Order_ID").ToString <> String.Empty And drConfirmedOrder("CustomerID").ToString <> String.Empty Then
                            Dim strCustomerID As String = drConfirmedOrder("CustomerID").ToString
                            Dim strOrderID As String = drConfirmedOrder("SGE_Order_ID").ToString
                            intCurrentStep += 1

                            ' With three orders, for example, the label reads "[1/3]", then
                            ' "[2/3]", then "[3/3]", while the bar moves in step with it.
                            lblProgress.Text = String.Format("Generating Sales Order for Order ID: [{0}] [{1}/{2}]...", strOrderID, intCurrentStep.ToString, intTotalStep.ToString)
                            pbarMaster.Position = intCurrentStep
                            Application.DoEvents()

                            ' Creates the sales order for one marketplace order, using the store's
                            ' prefix as the @Prefix parameter.
                            Using sqlcmd As New SqlCommand("pfMarketplaceCalteVanERPOrderGenerateSalesOrder", connection)
                                sqlcmd.CommandType = CommandType.StoredProcedure
                                sqlcmd.CommandTimeout = 600

                                With sqlcmd.Parameters

                                    .AddWithValue("@OrderID", strOrderID)
                                    .AddWithValue("@AcCompanyID", drStore("AcCompanyID").ToString)
                                    .AddWithValue("@StoreID", SmartMPStore.AcCalteVanERPStoreID)
                                    .AddWithValue("@CustomerID", strCustomerID)
                                    .AddWithValue("@AcDocumentDID", "2020")
                                    .AddWithValue("@Prefix", documentPrefix)

                                End With

                                sqlcmd.ExecuteNonQuery()
                            End Using

                            'AutoPost Sales Order
                            If strCompanyCountryID.Equals("SGP") Then
                                ' Filled with the document number that the generation procedure
                                ' recorded for this order.
                                Dim strSalesOrderID As String = String.Empty
                                Dim dtSalesOrder As New DataTable

                                ' Looks up the sales order matched to this channel order under the
                                ' channel ID "CALTEVAN_ERP". With no match, the order gets no
                                ' recalculation or posting, and the loop continues with the next
                                ' order.
                                Using sqlCheck As New SqlCommand("SELECT TOP 1 DocumentNo FROM AcDocumentMatchMarketPlace WHERE DocumentType = 'Sales Order' AND AcDocumentChannelOrderID = @AcDocumentChannelOrderID AND AcDocumentChannelID = 'CALTEVAN_ERP'", connection)
                                    sqlCheck.Parameters.AddWithValue("@AcDocumentChannelOrderID", strOrderID)

                                    If Not sqlCheck.ExecuteScalar Is Nothing Then
                                        strSalesOrderID = sqlCheck.ExecuteScalar.ToString

                                    Else
                                        strSalesOrderID = ""
                                        Continue For
                                    End If
                                End Using


                                ' Both tables are loaded through adapters that keep the data in
                                ' memory, so the recalculated rows can be written back afterwards.
                                Dim dtSalesOrderM As New DataTable("AcCusSalesOrderM")
                                Dim dtSalesOrderD As New DataTable("AcCusSalesOrderD")

                                Dim sqlcmMaster As New SqlCommand("SELECT * FROM AcCusSalesOrderM WHERE AcCusSalesOrderMID = @AcCusSalesOrderMID", connection)
                                sqlcmMaster.Parameters.AddWithValue("AcCusSalesOrderMID", strSalesOrderID)

                                Dim sqldaMaster As New SqlDataAdapter
                                sqldaMaster.SelectCommand = sqlcmMaster
                                ' Builds the UPDATE commands from the SELECT * query, so that
                                ' sqldaMaster.Update can save the changed master row.
                                Dim sqlbMaster As New SqlCommandBuilder(sqldaMaster)
                                sqldaMaster.Fill(dtSalesOrderM)


                                Dim sqlcmDetail As New SqlCommand("SELECT * FROM AcCusSalesOrderD WHERE AcCusSalesOrderMID = @AcCusSalesOrderMID", connection)
                                sqlcmDetail.Parameters.AddWithValue("AcCusSalesOrderMID", strSalesOrderID)

                                Dim sqldaDetail As New SqlDataAdapter
                                sqldaDetail.SelectCommand = sqlcmDetail
                                ' Does the same for the detail rows, which sqldaDetail.Update
                                ' saves later.
                                Dim sqlbDetail As New SqlCommandBuilder(sqldaDetail)
                                sqldaDetail.Fill(dtSalesOrderD)

                                For Each drSalesOrder As DataRow In dtSalesOrderM.Rows

                                    ' Every detail line is recomputed before the master calculator
                                    ' runs, because that calculator reads the whole detail table.
                                    For Each drSalesOrderDetail As DataRow In dtSalesOrderD.Rows
                                        'Redo GST Calculation Insert
                                        Dim strTaxID As String = drSalesOrderDetail("AcTaxID").ToString
                                        ' The tax rate is the one in force for this tax ID on the
                                        ' document date, not the rate at the time of the run.
                                        Dim decTaxPercent As Decimal = SmartGST.Instance(connection).TaxPercent(strTaxID, Convert.ToDateTime(drSalesOrder("DocumentDate")))
                                        drSalesOrderDetail("ItemGSTPercent") = decTaxPercent

                                        Dim decInputUnitPrice As Decimal = Convert.ToDecimal(drSalesOrderDetail("ItemUnitPriceInput"))
                                        Dim decInputQuantity As Decimal = Convert.ToDecimal(drSalesOrderDetail("ItemQuantity"))
                                        Dim strItemDiscountType As String = drSalesOrderDetail("ItemDiscountType").ToString
                                        Dim decItemCurrencyRate As Decimal = Convert.ToDecimal(drSalesOrderDetail("ItemCurrencyRate"))
                                        Dim bolIsGSTInclusive As Boolean = drSalesOrderDetail("ItemIsGSTInclusive").ToString.Equals("Y")
                                        ' The calculator takes the line's price, quantity,
                                        ' discount type, currency rate, the GST flags and the tax
                                        ' rate. Only ItemUnitPriceWithoutGST is copied back to the
                                        ' line.
                                        Dim cusInvoiceDetailCalculator As New SmartCusInvoiceDetailCalculator(decInputUnitPrice, decInputQuantity, strItemDiscountType, decItemCurrencyRate,
                                                                                                               drSalesOrder("IsEnableGST").ToString.Equals("Y"), bolIsGSTInclusive, decTaxPercent,
                                                                                                               drSalesOrder("IsEnableSLT").ToString.Equals("Y"), drSalesOrder("IsEnableSVT").ToString.Equals("Y"), "")
                                        drSalesOrderDetail("ItemUnitPriceWithoutGST") = cusInvoiceDetailCalculator.ItemUnitPriceWithoutGST
                                    Next

                                    'Master ReCalculate
                                    Dim strDocumentDiscountType As String = drSalesOrder("DocumentDiscountType").ToString
                                    Dim decCurrencyRate As Decimal = Convert.ToDecimal(drSalesOrder("CurrencyRate"))
                                    Dim bolIsRoundCent As Boolean = drSalesOrder("IsRoundCent").ToString.Equals("Y")
                                    ' Passes the updated detail table, so the master totals
                                    ' reflect the recomputed line prices. The value True is passed
                                    ' along with the rounding flag IsRoundCent.
                                    Dim cusInvoiceMasterCalculator As New SmartCusInvoiceMasterCalculator(dtSalesOrderD, strDocumentDiscountType, decCurrencyRate,
                                                                                                          drSalesOrder("IsEnableGST").ToString.Equals("Y"), drSalesOrder("IsEnableSLT").ToString.Equals("Y"), drSalesOrder("IsEnableSVT").ToString.Equals("Y"),
                                                                                                          True, bolIsRoundCent)

                                    'Master Update
                                    drSalesOrder("DocumentItemGrossTotal") = cusInvoiceMasterCalculator.DocumentItemGrossTotal
                                    drSalesOrder("DocumentItemDiscountTotal") = cusInvoiceMasterCalculator.DocumentItemDiscountTotal
                                    drSalesOrder("DocumentItemTotalPrice") = cusInvoiceMasterCalculator.DocumentItemTotalPrice
                                    drSalesOrder("DocumentDiscountType") = cusInvoiceMasterCalculator.DocumentDiscountType
                                    drSalesOrder("DocumentDiscountAmount") = cusInvoiceMasterCalculator.DocumentDiscountAmount
                                    drSalesOrder("DocumentNetAmount") = cusInvoiceMasterCalculator.DocumentNetAmount
                                    drSalesOrder("DocumentCentBalance") = cusInvoiceMasterCalculator.DocumentCentBalance
                                    drSalesOrder("DocumentFinalAmount") = cusInvoiceMasterCalculator.DocumentFinalAmount

                                    drSalesOrder("DocumentItemGrossTotalWithGST") = cusInvoiceMasterCalculator.DocumentItemGrossTotalWithGST 'Without GST + GST = normal unit price
                                    drSalesOrder("DocumentItemGrossTotalWithoutGST") = cusInvoiceMasterCalculator.DocumentItemGrossTotalWithoutGST 'Without GST
                                    drSalesOrder("DocumentItemDiscountAmountWithGST") = cusInvoiceMasterCalculator.DocumentItemDiscountAmountWithGST 'Without GST + GST = normal unit discount amount
                                    drSalesOrder("DocumentItemDiscountAmountWithoutGST") = cusInvoiceMasterCalculator.DocumentItemDiscountAmountWithoutGST 'Without GST
                                    drSalesOrder("DocumentItemTotalPriceWithGST") = cusInvoiceMasterCalculator.DocumentItemTotalPriceWithGST 'Without GST + GST = normal unit TotalPrice
                                    drSalesOrder("DocumentItemTotalPriceWithoutGST") = cusInvoiceMasterCalculator.DocumentItemTotalPriceWithoutGST 'Without GST
                                    drSalesOrder("DocumentItemGSTAmount") = cusInvoiceMasterCalculator.DocumentItemGSTAmount
                                    'Local
                                    drSalesOrder("DocumentItemLocalGSTAmount") = cusInvoiceMasterCalculator.DocumentItemLocalGSTAmount
                                    drSalesOrder("DocumentLocalItemGrossTotal") = cusInvoiceMasterCalculator.DocumentLocalItemGrossTotal
                                    drSalesOrder("DocumentLocalItemGrossTotalWithGST") = cusInvoiceMasterCalculator.DocumentLocalItemGrossTotalWithGST
                                    drSalesOrder("DocumentLocalItemGrossTotalWithoutGST") = cusInvoiceMasterCalculator.DocumentLocalItemGrossTotalWithoutGST
                                    drSalesOrder("DocumentLocalItemDiscountTotalWithGST") = cusInvoiceMasterCalculator.DocumentLocalItemDiscountTotalWithGST
                                    drSalesOrder("DocumentLocalItemDiscountTotalWithoutGST") = cusInvoiceMasterCalculator.DocumentLocalItemDiscountTotalWithoutGST
                                    drSalesOrder("DocumentLocalItemTotalPrice") = cusInvoiceMasterCalculator.DocumentLocalItemTotalPrice
                                    drSalesOrder("DocumentLocalDiscountAmount") = cusInvoiceMasterCalculator.DocumentLocalDiscountAmount
                                    drSalesOrder("DocumentLocalNetAmount") = cusInvoiceMasterCalculator.DocumentLocalNetAmount
                                    drSalesOrder("DocumentLocalCentBalance") = cusInvoiceMasterCalculator.DocumentLocalCentBalance
                                    drSalesOrder("DocumentLocalFinalAmount") = cusInvoiceMasterCalculator.DocumentLocalFinalAmount

                                    ' The master row is saved before the detail rows, and both are
                                    ' saved before posting, so the posting procedure reads the
                                    ' recalculated values from the database.
                                    sqldaMaster.Update(dtSalesOrderM)
                                    sqldaDetail.Update(dtSalesOrderD)


                                    ' Posts the sales order by its document number once its stored
                                    ' amounts have been refreshed.
                                    Using sqlcmd As New SqlCommand("pfPostCusSalesOrder", connection)
                                        sqlcmd.CommandType = CommandType.StoredProcedure
                                        sqlcmd.CommandTimeout = 600

                                        With sqlcmd
                                            .Parameters.AddWithValue("@DocumentNumber", strSalesOrderID)
                                            .ExecuteNonQuery()
                                            Application.DoEvents()
                                        End With
                                    End Using

                                Next

                            End If

                        End If
                    Next

                    ' Called with "N" for the same store and company as the "Y" call above, after
                    ' all of the store's orders have been handled.
                    DoLockGenerateInvoice("CALTEVAN_ERP", "N", SmartMPStore.AcCalteVanERPStoreID, drStore("AcCompanyID").ToString, connection)

                    intStoreCount += 1

                End If
            Loop
        End If

        ' Fills the bar completely, whatever each store's order count was, including runs in which
        ' no store was processed.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()
        Return strCusInvoiceStatus.ToString
    End Function

End Class

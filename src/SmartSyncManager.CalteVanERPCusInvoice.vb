' Generates customer invoices for pending orders store by store and, when the company's GST
' country is "SGP", recalculates and posts each generated invoice. The main function reads the
' active stores flagged for invoice generation and marks each one locked through
' DoLockGenerateInvoice. It then pulls that store's unmatched orders from a stored procedure and
' generates one invoice per order in its own transaction. Finally it clears the lock, while
' progress goes to pbarMaster and lblProgress and Application.DoEvents keeps the form painting.
' Smaller helpers compute a reciprocal exchange rate, check a PO location against a control table,
' resolve an item by stock ID and normalise values to trimmed strings.
Imports System.Net.Http.Headers
Imports System.Data.Sql
Imports Newtonsoft.Json
Imports System.Text
Imports System.Web
Imports System.Net.Http
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports CsvHelper
Imports CsvHelper.Configuration
Imports DevExpress.Utils.Menu
Imports System.Text.RegularExpressions
Imports FlexCel.Core
Imports System.Security.Cryptography
Imports System.Math
Imports FlexCel.Render
Imports LazopSdk
Imports LazopSdk.Api
Imports LazopSdk.Util
Imports BoostApiPack
Imports BoostApiSDK
Imports DevExpress.XtraSpreadsheet.Localization
Imports System.Web.UI.WebControls
Imports BoostApiSDK.Response
Imports BoostApiSDK.Payload
Imports DevExpress.Utils.Commands
Imports DevExpress.Office.Utils
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.Commands
Imports DevExpress.XtraReports.Native
Imports SmartGrabMartIntegration
Imports SmartGrabFoodIntegration
Imports SmartGrabMartIntegration.Payload
Imports SmartGrabFoodIntegration.APISetting
Imports System.ServiceModel.Channels
Imports System.ComponentModel.Design
Imports ComponentPro.Compression
Imports System.Runtime.InteropServices
Imports System.Security
Imports ComponentPro.Saml2
Imports BoostApiSDK.Payload.Request.Item
Imports BoostApiSDK.Payload.Request
Imports DevExpress.XtraReports.Expressions
Imports DevExpress.XtraEditors
Imports FlexCel.Report


Partial Public Class SmartSyncManager


    ''' <summary>
    ''' Returns the error text collected while generating, one line per failed order; an empty
    ''' string means no generation call raised an error. The connection must already be open,
    ''' because ExecuteNonQuery and BeginTransaction are called on it directly, and the form's
    ''' progress controls are updated throughout.
    ''' </summary>
    Public Function DoProcess_Generate_CalteVanERP_CusInvoice(ByVal paramConnection As SqlConnection) As String
        Dim myConnection As SqlConnection = paramConnection
        Dim strCustomerID As String = String.Empty
        Dim strOrderID As String = String.Empty
        Dim strWHNoPrefix As String = String.Empty

        Dim dt_StoreChannel As New DataTable
        ' The store list is read once up front. A store is processed only if it is active, has an
        ' ID and has IsGenerateCusInvoice set to 'Y'.
        Using adapter As New SqlClient.SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND (IsGenerateCusInvoice = 'Y')", myConnection)
            adapter.Fill(dt_StoreChannel)
            Application.DoEvents()
        End Using
        Dim intStCh As Integer = 0

        Dim strResult As New StringBuilder
        Dim intTotalRecord As Integer = 0

        Dim DT_Total_CalteVanER_Order_Qty As New DataTable
        ' This count covers every store, not just one. If no order anywhere is flagged
        ' IsSelectedForInvoice, the whole store loop is skipped and the method goes straight to
        ' "Process Completed" with an empty result.
        Using Adapter As New SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcCalteVanERPOrderStatus WHERE IsSelectedForInvoice = 'Y'", myConnection)
            Adapter.Fill(DT_Total_CalteVanER_Order_Qty)
            Application.DoEvents()
        End Using
        ' The query returns a single row, so this loop assigns the count exactly once.
        For Each r As DataRow In DT_Total_CalteVanER_Order_Qty.Rows
            intTotalRecord = r("Result")
        Next

        If intTotalRecord > 0 Then
            ' The index is advanced by hand, so every path through the body must increment
            ' intStCh: the locked-store skip does it, and so does the end of the loop.
            Do While intStCh < dt_StoreChannel.Rows.Count
                Dim dt_Generate_Order = dt_StoreChannel.Rows(intStCh)
                Dim objCH As New SmartCalteVanERPStore(dt_Generate_Order)

                ' The day setting is negated to go back in time. For example, a value of 7 gives
                ' -7, so the window runs from midnight seven days ago to 23:59:59 today.
                Dim intDays = Convert.ToInt32(dt_Generate_Order("SGE_InvoiceGeneratedFromDays") * -1)
                Dim dteOrderDateFrom As Date = Now.Date.AddDays(intDays)

                ' detect any lock
                Dim DT_CheckLock As New DataTable

                ' If this returns a row, the store is already marked IsLockGenerateCusInvoice =
                ' 'Y'. The store is then skipped without reading or changing its orders, and the
                ' lock is left as it is.
                Using cmd As New SqlCommand("SELECT 1 AS Result FROM AcCalteVanERPStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcCalteVanERPStoreID = @AcCalteVanERPStoreID AND AcCompanyID = @AcCompanyID", myConnection)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = 600
                    cmd.Parameters.AddWithValue("@AcCalteVanERPStoreID", objCH.AcCalteVanERPStoreID)
                    cmd.Parameters.AddWithValue("@AcCompanyID", dt_Generate_Order("AcCompanyID").ToString)
                    cmd.ExecuteNonQuery()
                    Dim ady As New SqlDataAdapter(cmd)
                    ady.Fill(DT_CheckLock)
                    Application.DoEvents()
                End Using
                If DT_CheckLock.Rows.Count > 0 Then
                    intStCh += 1
                    Continue Do
                End If

                ' Marks the store locked before any of its orders are touched; the matching call
                ' with "N" after the order loop releases it. Only the generation call below sits
                ' inside a Try. An exception raised elsewhere in this store's processing, such as
                ' in the order query or the SGP recalculation, leaves the method before the
                ' release is reached.
                DoLockGenerateInvoice("CALTEVAN_ERP", "Y", objCH.AcCalteVanERPStoreID, dt_Generate_Order("AcCompanyID").ToString, paramConnection)

                ' When the setting is ORDER_ID, an empty prefix is sent. Otherwise the document
                ' prefix is used. The prefix is reset for each store, so an empty setting or an
                ' empty document prefix sends an empty prefix.
                strWHNoPrefix = String.Empty
                If Not (IsDBNull(dt_Generate_Order("SGE_CusInvoicePrefixSetting").ToString)) Then
                    If Not (dt_Generate_Order("SGE_CusInvoicePrefixSetting").ToString = String.Empty) Then
                        If dt_Generate_Order("SGE_CusInvoicePrefixSetting").ToString <> "ORDER_ID" Then
                            If Not (IsDBNull(dt_Generate_Order("SGE_CusInvoiceDocumentPrefix").ToString)) Then
                                If Not (dt_Generate_Order("SGE_CusInvoiceDocumentPrefix").ToString = String.Empty) Then
                                    strWHNoPrefix = dt_Generate_Order("SGE_CusInvoiceDocumentPrefix").ToString
                                End If
                            End If
                        Else
                            strWHNoPrefix = String.Empty
                        End If
                    End If
                End If


                Dim DT_Match_OpenOrders As New DataTable
                ' Returns the candidate orders for this company and store within the date window.
                ' Each row is expected to carry SGE_Order_ID and CustomerID, which the loop below
                ' reads.
                Using cmd As New SqlCommand("pfMarketplaceCalteVanERPGetUnmatchedOrders", myConnection)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600
                    cmd.Parameters.AddWithValue("@AcCompanyID", dt_Generate_Order("AcCompanyID").ToString)
                    cmd.Parameters.AddWithValue("@AcCalteVanERPStoreID", objCH.AcCalteVanERPStoreID)
                    cmd.Parameters.AddWithValue("@OrderDateFrom", dteOrderDateFrom)
                    cmd.Parameters.AddWithValue("@OrderDateTo", New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59))
                    cmd.ExecuteNonQuery()
                    Dim ady As New SqlDataAdapter(cmd)
                    ady.Fill(DT_Match_OpenOrders)
                    Application.DoEvents()
                End Using

                Dim intTotalOrder As Integer = DT_Match_OpenOrders.Rows.Count
                Dim intRecordNo As Integer = 0

                ' The bar's maximum is reset for each store to that store's order count, so the
                ' bar restarts for every store.
                pbarMaster.Properties.Maximum = intTotalOrder

                Dim strCMP_ID = dt_Generate_Order("AcCompanyID").ToString
                ' The country is looked up once per store from the store's company. It decides
                ' whether the recalculation and posting block runs for every order of that store.
                Dim strBranchCountryID = SmartGST.Instance(myConnection).GSTCountryID(strCMP_ID)

                For Each r As DataRow In DT_Match_OpenOrders.Rows
                    ' A row with a blank order ID or customer ID is skipped without advancing
                    ' intRecordNo. In that case the bar can finish below its maximum for the
                    ' store.
                    If r("SGE_Order_ID").ToString <> String.Empty And r("CustomerID").ToString <> String.Empty Then
                        strCustomerID = r("CustomerID").ToString
                        strOrderID = r("SGE_Order_ID").ToString

                        intRecordNo += 1

                        lblProgress.Text = $"Generating Customer Invoice for Order ID: [{strOrderID}] [{intRecordNo.ToString}/{intTotalOrder.ToString}]..."
                        pbarMaster.Position = intRecordNo
                        Application.DoEvents()

                        Dim sqlTrans As SqlTransaction = Nothing

                        ' Each order commits or rolls back on its own. An error is recorded in the
                        ' result after rollback and processing moves on to the next order.
                        Try
                            ' The transaction wraps only the invoice-generation procedure. The
                            ' recalculation, table updates and posting further down run on the
                            ' connection without a transaction.
                            sqlTrans = myConnection.BeginTransaction
                            Using cmd As New SqlCommand("pfMarketplaceCalteVanERPOrderGenerateCustomerInvoice", myConnection)
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.CommandTimeout = 600
                                cmd.Transaction = sqlTrans
                                With cmd.Parameters
                                    .AddWithValue("@OrderID", strOrderID)
                                    .AddWithValue("@AcCompanyID", dt_Generate_Order("AcCompanyID").ToString)
                                    .AddWithValue("@StoreID", objCH.AcCalteVanERPStoreID)
                                    .AddWithValue("@CustomerID", strCustomerID)
                                    .AddWithValue("@AcDocumentDID", "2060")
                                    .AddWithValue("@Prefix", strWHNoPrefix)
                                End With
                                cmd.ExecuteNonQuery()
                                sqlTrans.Commit()
                            End Using
                        Catch ex As Exception
                            If sqlTrans IsNot Nothing Then
                                sqlTrans.Rollback()
                            End If
                            ' A failed order is only recorded here. The SGP block below still runs
                            ' for it and goes on only if a matching customer invoice row is found
                            ' for the order ID.
                            strResult.AppendLine($"Order ID: [{strOrderID}] {ex.Message}")
                        End Try

                        ' Retrieve customer invoice information
                        If strBranchCountryID.Equals("SGP") Then
                            Dim strCusInvoiceNo As String = String.Empty
                            Dim DT_Inv As New DataTable
                            ' Looks up the invoice number recorded for this order under the
                            ' 'CALTEVAN_ERP' channel. The same number is then used as the
                            ' AcCusInvoiceMID key for the master and detail tables.
                            Using cmd As New SqlCommand("SELECT TOP 1 DocumentNo FROM AcDocumentMatchMarketPlace WHERE DocumentType = 'Customer Invoice' AND AcDocumentChannelOrderID = @AcDocumentChannelOrderID AND AcDocumentChannelID = 'CALTEVAN_ERP'", myConnection)
                                cmd.Parameters.AddWithValue("@AcDocumentChannelOrderID", strOrderID)
                                ' ExecuteScalar returns Nothing when no row matches. In that case
                                ' Continue For moves on to the next order, skipping recalculation
                                ' and posting for this one.
                                If Not (cmd.ExecuteScalar() Is Nothing) Then
                                    strCusInvoiceNo = cmd.ExecuteScalar().ToString
                                Else
                                    strCusInvoiceNo = ""
                                    Continue For
                                End If
                            End Using

                            ' Start to reconcile the customer invoice gst tax amount
                            Dim dt_AcCusInvoiceM As New DataTable("AcCusInvoiceM")
                            Dim dt_AcCusInvoiceD As New DataTable("AcCusInvoiceD")
                            ' Each adapter's SELECT * feeds a SqlCommandBuilder, which derives the
                            ' UPDATE commands used by the Update calls below. That derivation
                            ' needs the selected table to expose a primary key.
                            Dim MyCommand_AcGRNM As New SqlCommand("SELECT * FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @AcCusInvoiceMID", myConnection)
                            MyCommand_AcGRNM.Parameters.AddWithValue("AcCusInvoiceMID", strCusInvoiceNo)
                            Dim MyDataAdapter_AcGRNM As New SqlDataAdapter
                            MyDataAdapter_AcGRNM.SelectCommand = MyCommand_AcGRNM
                            Dim MybuilderGRNM As SqlCommandBuilder = New SqlCommandBuilder(MyDataAdapter_AcGRNM)
                            MyDataAdapter_AcGRNM.Fill(dt_AcCusInvoiceM)

                            Dim MyCommand_AcGRND As New SqlCommand("SELECT * FROM AcCusInvoiceD WHERE AcCusInvoiceMID = @AcCusInvoiceMID", myConnection)
                            MyCommand_AcGRND.Parameters.AddWithValue("AcCusInvoiceMID", strCusInvoiceNo)
                            Dim MyDataAdapter_AcGRND As New SqlDataAdapter
                            MyDataAdapter_AcGRND.SelectCommand = MyCommand_AcGRND
                            Dim MybuilderGRND As SqlCommandBuilder = New SqlCommandBuilder(MyDataAdapter_AcGRND)
                            MyDataAdapter_AcGRND.Fill(dt_AcCusInvoiceD)

                            ' Every detail row of the invoice is recomputed inside each master row
                            ' before that master row's totals are computed.
                            For Each grnrow As DataRow In dt_AcCusInvoiceM.Rows
                                For Each itemrow As DataRow In dt_AcCusInvoiceD.Rows
                                    Dim strTaxID = itemrow("AcTaxID").ToString
                                    ' The tax rate is resolved from each line's tax ID as of the
                                    ' invoice's DocumentDate. The line's ItemGSTPercent is
                                    ' overwritten with that rate.
                                    Dim strTaxPercent = SmartGST.Instance(myConnection).TaxPercent(strTaxID, Convert.ToDateTime(grnrow("DocumentDate")))
                                    itemrow("ItemGSTPercent") = strTaxPercent

                                    Dim ItemUnitPriceInput As Decimal = Convert.ToDecimal(itemrow("ItemUnitPriceInput"))
                                    Dim ItemQuantity As Decimal = Convert.ToDecimal(itemrow("ItemQuantity"))
                                    Dim ItemDiscountType As String = itemrow("ItemDiscountType").ToString
                                    Dim ItemCurrencyRate As Decimal = Convert.ToDecimal(itemrow("ItemCurrencyRate"))
                                    Dim ItemIsGSTInclusive As Boolean = itemrow("ItemIsGSTInclusive").ToString.Equals("Y")

                                    ' The line calculator takes price, quantity, discount type,
                                    ' currency rate and the invoice's GST, SLT and SVT switches.
                                    ' Only ItemUnitPriceWithoutGST is written back to the line;
                                    ' other line amounts keep their stored values.
                                    Dim objItemDetailCalculator As New SmartCusInvoiceDetailCalculator(ItemUnitPriceInput,
                                            ItemQuantity,
                                            ItemDiscountType,
                                            ItemCurrencyRate,
                                            grnrow("IsEnableGST").ToString.Equals("Y"),
                                            ItemIsGSTInclusive,
                                            strTaxPercent,
                                            grnrow("IsEnableSLT").ToString.Equals("Y"),
                                            grnrow("IsEnableSVT").ToString.Equals("Y"), "")
                                    itemrow("ItemUnitPriceWithoutGST") = objItemDetailCalculator.ItemUnitPriceWithoutGST

                                Next
                                Dim DocumentDiscountType As String = grnrow("DocumentDiscountType").ToString
                                Dim CurrencyRate As Decimal = Convert.ToDecimal(grnrow("CurrencyRate"))
                                Dim IsIncludeGST_UnitPrice As Boolean = grnrow("IsRoundCent").ToString.Equals("Y")
                                ' The master calculator reads the whole detail table, so it must
                                ' run after the line loop has updated every row. The last argument
                                ' is the value taken from the IsRoundCent column.
                                Dim objMasterCalculator As New SmartCusInvoiceMasterCalculator(dt_AcCusInvoiceD, DocumentDiscountType,
                                            CurrencyRate,
                                            grnrow("IsEnableGST").ToString.Equals("Y"),
                                            grnrow("IsEnableSLT").ToString.Equals("Y"),
                                            grnrow("IsEnableSVT").ToString.Equals("Y"),
                                            True,
                                            IsIncludeGST_UnitPrice)
                                ' The document-currency totals come first, followed by the split
                                ' of each total into amounts with and without GST.
                                grnrow("DocumentItemGrossTotal") = objMasterCalculator.DocumentItemGrossTotal
                                grnrow("DocumentItemDiscountTotal") = objMasterCalculator.DocumentItemDiscountTotal
                                grnrow("DocumentItemTotalPrice") = objMasterCalculator.DocumentItemTotalPrice
                                grnrow("DocumentDiscountType") = objMasterCalculator.DocumentDiscountType
                                grnrow("DocumentDiscountAmount") = objMasterCalculator.DocumentDiscountAmount
                                grnrow("DocumentNetAmount") = objMasterCalculator.DocumentNetAmount
                                grnrow("DocumentCentBalance") = objMasterCalculator.DocumentCentBalance
                                grnrow("DocumentFinalAmount") = objMasterCalculator.DocumentFinalAmount

                                grnrow("DocumentItemGrossTotalWithGST") = objMasterCalculator.DocumentItemGrossTotalWithGST
                                grnrow("DocumentItemGrossTotalWithoutGST") = objMasterCalculator.DocumentItemGrossTotalWithoutGST
                                grnrow("DocumentItemDiscountAmountWithGST") = objMasterCalculator.DocumentItemDiscountAmountWithGST
                                grnrow("DocumentItemDiscountAmountWithoutGST") = objMasterCalculator.DocumentItemDiscountAmountWithoutGST
                                grnrow("DocumentItemTotalPriceWithGST") = objMasterCalculator.DocumentItemTotalPriceWithGST
                                grnrow("DocumentItemTotalPriceWithoutGST") = objMasterCalculator.DocumentItemTotalPriceWithoutGST
                                grnrow("DocumentItemGSTAmount") = objMasterCalculator.DocumentItemGSTAmount

                                ' These are the local-currency counterparts of the totals above,
                                ' all taken from the same calculator instance.
                                grnrow("DocumentItemLocalGSTAmount") = objMasterCalculator.DocumentItemLocalGSTAmount
                                grnrow("DocumentLocalItemGrossTotal") = objMasterCalculator.DocumentLocalItemGrossTotal
                                grnrow("DocumentLocalItemGrossTotalWithGST") = objMasterCalculator.DocumentLocalItemGrossTotalWithGST
                                grnrow("DocumentLocalItemGrossTotalWithoutGST") = objMasterCalculator.DocumentLocalItemGrossTotalWithoutGST
                                grnrow("DocumentLocalItemDiscountTotalWithGST") = objMasterCalculator.DocumentLocalItemDiscountTotalWithGST
                                grnrow("DocumentLocalItemDiscountTotalWithoutGST") = objMasterCalculator.DocumentLocalItemDiscountTotalWithoutGST
                                grnrow("DocumentLocalItemTotalPrice") = objMasterCalculator.DocumentLocalItemTotalPrice
                                grnrow("DocumentLocalDiscountAmount") = objMasterCalculator.DocumentLocalDiscountAmount
                                grnrow("DocumentLocalNetAmount") = objMasterCalculator.DocumentLocalNetAmount
                                grnrow("DocumentLocalCentBalance") = objMasterCalculator.DocumentLocalCentBalance
                                grnrow("DocumentLocalFinalAmount") = objMasterCalculator.DocumentLocalFinalAmount


                                ' The master row is written before the detail rows. Both updates
                                ' run outside a transaction, so each one takes effect on its own.
                                MyDataAdapter_AcGRNM.Update(dt_AcCusInvoiceM)

                                MyDataAdapter_AcGRND.Update(dt_AcCusInvoiceD)

                                ' Posting runs only after the recalculated master and detail rows
                                ' have been saved, so the procedure sees the new amounts.
                                Using cmd As New SqlCommand("pfPostCusInvoice", myConnection)
                                    cmd.CommandType = CommandType.StoredProcedure
                                    cmd.CommandTimeout = 600

                                    With cmd
                                        .Parameters.AddWithValue("@DocumentNumber", strCusInvoiceNo)
                                        .ExecuteNonQuery()
                                        Application.DoEvents()
                                    End With
                                End Using

                            Next
                        End If
                        ' End of retrieve customer invoice information

                    End If
                Next

                ' Releases the store lock once every order of the store has been handled,
                ' including orders whose generation failed.
                DoLockGenerateInvoice("CALTEVAN_ERP", "N", objCH.AcCalteVanERPStoreID, dt_Generate_Order("AcCompanyID").ToString, paramConnection)
                intStCh += 1
            Loop
        End If
        ' The bar is forced to full and the label to completed on every normal exit, whether or
        ' not errors were collected.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"

        Application.DoEvents()

        ' The caller can treat an empty string as a run in which no generation call failed.
        Return strResult.ToString
    End Function

    'Newly added for CalteVanERP
    ' Helper: convert an exchange rate to its local (reciprocal) rate
    Private Function ConvertToLocalExchangeRate(ByVal currency_value As String) As Decimal

        ' return 1 as default
        Dim decExchangeRate As Decimal = 1D

        ' A null or empty input returns the default of 1. Otherwise the reciprocal is returned:
        ' "4" gives 0.25 and "0.25" gives 4. A zero rate throws DivideByZeroException, and
        ' non-numeric text throws from Convert.ToDecimal.
        If Not String.IsNullOrEmpty(currency_value) Then
            Dim wh_exchange_rate = Convert.ToDecimal(currency_value)
            decExchangeRate = 1D / wh_exchange_rate
        End If

        Return decExchangeRate
    End Function

    'Newly added for CalteVanERP 25.07.2025 for multiple po location for shared warehouse
    Private Function IsAllowedCalteVanPOLocation(ByVal acCompanyID As String,
                                                  ByVal acCalteVanERPStoreID As String,
                                                  ByVal acLocationIDTo As String,
                                                  ByVal myConnection As SqlConnection) As Boolean
        ' True only when the control table has a row for this exact company, store and location. A
        ' location with no row is therefore rejected.
        Dim dtPOLocation As New DataTable
        Using adapter As New SqlDataAdapter("
        SELECT 1 AS Result
        FROM AcCalteVanERPPOLocationControl WITH (NOLOCK)
        WHERE AcCompanyID = @AcCompanyID
          AND AcCalteVanERPStoreID = @AcCalteVanERPStoreID
          AND AcLocationID = @AcLocationID
    ", myConnection)
            ' All three values are bound as parameters, so they are matched exactly as passed,
            ' with no trimming.
            adapter.SelectCommand.Parameters.AddWithValue("@AcCompanyID", acCompanyID)
            adapter.SelectCommand.Parameters.AddWithValue("@AcCalteVanERPStoreID", acCalteVanERPStoreID)
            adapter.SelectCommand.Parameters.AddWithValue("@AcLocationID", acLocationIDTo)
            adapter.Fill(dtPOLocation)
        End Using

        ' NOLOCK lets the check read rows that are not yet committed. Any number of matching rows
        ' counts as allowed.
        Return dtPOLocation.Rows.Count > 0
    End Function

    'Newly added for CalteVanERP 06.11.2025 , to resolve item from AcItemMultiUOM using StockID (AcItemCode)
    Private Function ResolveCalteVanItemByStockID(ByVal acCompanyId As String,
                                              ByVal storeId As String,
                                              ByVal stockId As String,
                                              ByVal uomId As String,
                                              ByRef itemId As Long,
                                              ByRef isku As String,
                                              ByRef itemName As String,
                                              ByVal paramConnection As SqlConnection) As Boolean

        ' The outputs are cleared first, so every False return leaves the caller with 0 and empty
        ' strings rather than values from an earlier call.
        itemId = 0
        isku = ""
        itemName = ""

        Dim dt As New DataTable

        ' STEP 1 : Call SP (Primary Resolver)
        Using da As New SqlDataAdapter("EXEC dbo.pfMarketplaceCalteVanERPMapItemByStockID @AcCompanyID,@StoreID,@StockID,@UOMID", paramConnection)
            ' A long timeout is used for the mapping procedure, matching the timeouts used for the
            ' other procedures.
            da.SelectCommand.CommandTimeout = 600
            da.SelectCommand.Parameters.AddWithValue("@AcCompanyID", acCompanyId)
            da.SelectCommand.Parameters.AddWithValue("@StoreID", storeId)
            da.SelectCommand.Parameters.AddWithValue("@StockID", stockId)
            ' A blank or whitespace-only UOM is sent as NULL rather than as an empty string.
            If String.IsNullOrWhiteSpace(uomId) Then
                da.SelectCommand.Parameters.AddWithValue("@UOMID", DBNull.Value)
            Else
                da.SelectCommand.Parameters.AddWithValue("@UOMID", uomId)
            End If

            da.Fill(dt)
        End Using

        ' No mapping = fail
        If dt.Rows.Count = 0 Then Return False

        ' Only the first returned row is used; any further rows are ignored.
        Dim r As DataRow = dt.Rows(0)

        ' Extract ID / SKU (either can be present depending on SP version)
        If dt.Columns.Contains("SGE_Item_ID") AndAlso Not IsDBNull(r("SGE_Item_ID")) Then
            itemId = Convert.ToInt64(r("SGE_Item_ID"))
        End If

        If dt.Columns.Contains("SGE_iSKU") AndAlso Not IsDBNull(r("SGE_iSKU")) Then
            isku = r("SGE_iSKU").ToString()
        End If

        ' The name is read but does not count toward success. For example, ID 0 with iSKU "A1"
        ' returns True, and ID 15 with no iSKU returns True. A name alone with ID 0 and a blank
        ' iSKU returns False.
        If dt.Columns.Contains("SGE_Item_Name") AndAlso Not IsDBNull(r("SGE_Item_Name")) Then
            itemName = r("SGE_Item_Name").ToString()
        End If

        ' Success condition: must match either itemid or isku
        Return (itemId > 0) OrElse (Not String.IsNullOrWhiteSpace(isku))

    End Function

    'Newly added for CalteVanERP , to prevent error when reading the json data, this is a very important safe guard or trim process
    Private Function SafeStr(ByVal v As Object) As String
        ' Nothing and DBNull both become an empty string. Any other value is converted and
        ' trimmed, so "  A1 " gives "A1" and the number 12 gives "12".
        If v Is Nothing OrElse v Is DBNull.Value Then Return ""
        Return Convert.ToString(v).Trim()
    End Function

End Class

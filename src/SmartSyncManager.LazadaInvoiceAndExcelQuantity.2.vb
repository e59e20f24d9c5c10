' Creates customer invoices for completed marketplace orders from two store tables,
' AcCalteVanStore and AcLazadaStore, using stored procedures on a connection the caller supplies.
' Each run first counts the order-status rows flagged for invoicing and does nothing when that
' count is zero. It then walks the active stores. For each store it sets a lock flag through
' DoLockGenerateInvoice, fetches the store's unmatched orders within a day window that ends
' tonight, and calls a generate procedure once per order with a prefix taken from the store's
' settings. The second run also recomputes and posts each new invoice when the store's company
' uses the SGP GST country.
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Net.Http
Imports System.Configuration
Imports Atp.SmartFtpClientCore
Imports Atp.SmartFtpClient
Imports Atp.SmartFileSystemCore
Imports Atp.SmartFileSystem
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web
Imports System.Net.Mail
Imports System.Data.SqlClient

Imports CsvHelper
Imports Newtonsoft.Json
Imports SmartEInvoiceRestClient
Imports Newtonsoft.Json.Linq
Imports DevExpress.Utils.MVVM.Services

Imports Stimulsoft
Imports Stimulsoft.Base
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Export
Imports Stimulsoft.Report.Components
Imports BoostApiSDK
Imports System.Security.Cryptography

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' For each active CalteVan store set to invoice completed orders, locks the store and creates
    ''' a customer invoice for every unmatched order in its date window, then unlocks it. Stores
    ''' already locked are left untouched.
    ''' </summary>
    Public Function DoProcess_Generate_CalteVan_CusInvoice(ByVal paramConnection As SqlConnection) As String

        ' The connection must already be open: ExecuteNonQuery and BeginTransaction throw on a
        ' closed connection, and these methods never open or close it.
        Dim lvSqlConnection As SqlConnection = paramConnection
        ' These per-order values are declared once for the whole run and overwritten for each
        ' order. They carry no state from one store to the next.
        Dim lvCustomerID As String = String.Empty
        Dim lvOrderID As String = String.Empty
        Dim lvPrefix As String = String.Empty

        Dim lvSqlDataTable_Site As New DataTable

        ' The whole store list is loaded once, before any store is processed, so store changes
        ' made during the run are not seen until the next call.
        Using lvSqlDataAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM AcCalteVanStore WHERE IsActive = 'Y' AND AcCalteVanStoreID IS NOT NULL AND (IsGenerateCusInvoiceforCompleted = 'Y')", lvSqlConnection)
            lvSqlDataAdapter.Fill(lvSqlDataTable_Site)
            ' DoEvents pumps the WinForms message loop between long database calls, so the UI
            ' stays responsive while the run works.
            Application.DoEvents()
        End Using

        Dim lvIndex As Integer = 0
        Dim lvResult As New StringBuilder

        Dim lvMatchingCount As Integer = 0
        Dim lvDT_GetCountMatching As New DataTable

        ' The count covers the whole status table, not one store. When it is zero, no store is
        ' visited or locked at all.
        Using lvSqlDataAdapter As New SqlClient.SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcCalteVanOrderStatus WHERE IsSelectedForInvoice = 'Y'", lvSqlConnection)
            lvSqlDataAdapter.Fill(lvDT_GetCountMatching)
            Application.DoEvents()
        End Using

        ' An aggregate query always returns exactly one row, so this loop assigns the count once.
        For Each lvDR_CountMatching As DataRow In lvDT_GetCountMatching.Rows
            lvMatchingCount = lvDR_CountMatching.Item("Result")
        Next

        If lvMatchingCount > 0 Then

            ' Each pass must advance lvIndex exactly once. The skip branch does it before Continue
            ' While, and the normal path does it after the Finally. A new early exit that leaves
            ' the index unchanged would process the same store forever.
            While lvIndex < lvSqlDataTable_Site.Rows.Count

                Dim lvDataRow_Site As DataRow = lvSqlDataTable_Site.Rows(lvIndex)
                ' The wrapper is built from the store row, and only its AcCalteVanStoreID is used
                ' here.
                Dim lvSGStore As New SmartCalteVanStore(lvDataRow_Site)

                ' The setting is a number of days back from today. For example, 7 becomes -7, so
                ' OrderDateFrom is midnight seven days ago. With OrderDateTo at 23:59:59 today,
                ' the window covers eight calendar dates. A value of 0 covers today only.
                Dim lvSG_InvoiceGenerateFromDays As Integer = Convert.ToInt32(lvDataRow_Site.Item("SG_InvoiceGeneratedFromDays") * -1)
                Dim lvOrderDateFrom As Date = Now.Date.AddDays(lvSG_InvoiceGenerateFromDays)

                Dim lvDT_CheckLock As New DataTable

                ' The check returns a row only when the lock flag is 'Y' for this store and
                ' company pair. Only the row count is used.
                Using lvSQLCmd As New SqlClient.SqlCommand("SELECT 1 AS Result FROM AcCalteVanStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcCalteVanStoreID = @AcCalteVanStoreID AND AcCompanyID = @AcCompanyID", lvSqlConnection)

                    lvSQLCmd.CommandType = CommandType.Text
                    lvSQLCmd.CommandTimeout = 600

                    lvSQLCmd.Parameters.AddWithValue("@AcCalteVanStoreID", lvSGStore.AcCalteVanStoreID)
                    lvSQLCmd.Parameters.AddWithValue("@AcCompanyID", lvDataRow_Site.Item("AcCompanyID").ToString)
                    lvSQLCmd.ExecuteNonQuery()

                    Dim lvSqlDataAdapt As New SqlClient.SqlDataAdapter(lvSQLCmd)
                    lvSqlDataAdapt.Fill(lvDT_CheckLock)

                    Application.DoEvents()
                End Using

                ' IsLockGenerateCusInvoice works as a per-store mutex. A store already flagged 'Y'
                ' is skipped, so runs cannot overlap on it. Otherwise the flag is set here and
                ' cleared only after the order loop, in a Finally block, so an error in between
                ' still clears the flag.
                If lvDT_CheckLock.Rows.Count > 0 Then
                    lvIndex += 1
                    Continue While
                Else

                    'Do Lock Generate Invoice 
                    DoLockGenerateInvoice("CALTEVAN", "Y", lvSGStore.AcCalteVanStoreID, lvDataRow_Site.Item("AcCompanyID").ToString(), lvSqlConnection)

                End If

                ' The Try opens after the lock is set, so its Finally clears only flags that this
                ' run set. A store skipped because another run holds its flag keeps that flag.
                Try
                'Customer Invoice Setting
                lvPrefix = String.Empty
                If IsDBNull(lvDataRow_Site.Item("SG_CusInvoicePrefixSetting").ToString()) = False AndAlso lvDataRow_Site.Item("SG_CusInvoicePrefixSetting").ToString() <> String.Empty Then
                    ' lvPrefix is reset for each store and is only assigned inside
                    ' these branches. When this store's settings are empty, no prefix
                    ' is used. ORDER_ID forces an empty prefix.
                    If lvDataRow_Site.Item("SG_CusInvoicePrefixSetting").ToString() = "ORDER_ID" Then
                        lvPrefix = String.Empty
                    Else
                        ' Example: a setting other than ORDER_ID, such as a custom mode, combined
                        ' with a document prefix of INV gives the prefix INV. If the document
                        ' prefix is blank, the prefix stays empty.
                        If IsDBNull(lvDataRow_Site.Item("SG_CusInvoiceDocumentPrefix").ToString()) = False AndAlso lvDataRow_Site.Item("SG_CusInvoiceDocumentPrefix").ToString() <> String.Empty Then
                            lvPrefix = lvDataRow_Site.Item("SG_CusInvoiceDocumentPrefix").ToString()
                        End If
                    End If
                End If

                Dim lvDataTable_Order As New DataTable

                ' The procedure receives the company, store and date window, and returns the
                ' orders still to be invoiced. The loop below reads their SG_Order_ID and
                ' CustomerID columns.
                Using lvSqlCommand As New SqlClient.SqlCommand("pfMarketplaceCalteVanGetUnmatchedOrders", lvSqlConnection)
                    lvSqlCommand.CommandType = CommandType.StoredProcedure
                    lvSqlCommand.CommandTimeout = 600
                    lvSqlCommand.Parameters.AddWithValue("@AcCompanyID", lvDataRow_Site.Item("AcCompanyID").ToString())
                    lvSqlCommand.Parameters.AddWithValue("@AcCalteVanStoreID", lvSGStore.AcCalteVanStoreID)

                    lvSqlCommand.Parameters.AddWithValue("@OrderDateFrom", lvOrderDateFrom)
                    ' The upper bound is built from today's date parts with the time set to
                    ' 23:59:59, so orders placed at any time today fall inside the window.
                    lvSqlCommand.Parameters.AddWithValue("@OrderDateTo", New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59))

                    lvSqlCommand.ExecuteNonQuery()

                    Dim lvSqlDataAdapter As New SqlClient.SqlDataAdapter(lvSqlCommand)
                    lvSqlDataAdapter.Fill(lvDataTable_Order)

                    Application.DoEvents()
                End Using


                For Each lvDataRow_Order As DataRow In lvDataTable_Order.Rows
                    ' Rows missing either the order id or the customer id are skipped without any
                    ' message and are not invoiced.
                    If (lvDataRow_Order("SG_Order_ID").ToString <> String.Empty) And (lvDataRow_Order("CustomerID").ToString <> String.Empty) Then

                        lvCustomerID = lvDataRow_Order("CustomerID").ToString
                        lvOrderID = lvDataRow_Order("SG_Order_ID").ToString

                        ' Each order is a separate procedure call with no transaction. If one call
                        ' throws, the exception leaves the order loop, the Finally clears the
                        ' lock, and the error reaches the caller, so any stores after this one are
                        ' not processed.
                        Using lvSQLCmd As New SqlClient.SqlCommand("pfMarketplaceCalteVanOrderGenerateCustomerInvoice", lvSqlConnection)

                            lvSQLCmd.CommandType = CommandType.StoredProcedure
                            lvSQLCmd.CommandTimeout = 600
                            lvSQLCmd.Parameters.AddWithValue("@OrderID", lvOrderID)
                            lvSQLCmd.Parameters.AddWithValue("@AcCompanyID", lvDataRow_Site.Item("AcCompanyID").ToString())
                            lvSQLCmd.Parameters.AddWithValue("@StoreID", lvSGStore.AcCalteVanStoreID)
                            lvSQLCmd.Parameters.AddWithValue("@CustomerID", lvCustomerID)
                            ' The same constant document id is passed for every invoice in both
                            ' runs. Its meaning is decided inside the procedure.
                            lvSQLCmd.Parameters.AddWithValue("@AcDocumentDID", "2060")
                            ' When no prefix applies, an empty string is passed, not DBNull.
                            lvSQLCmd.Parameters.AddWithValue("@Prefix", lvPrefix)

                            lvSQLCmd.ExecuteNonQuery()

                        End Using

                    End If
                Next

                Finally
                ' Do UNLock Generate Invoice
                DoLockGenerateInvoice("CALTEVAN", "N", lvSGStore.AcCalteVanStoreID, lvDataRow_Site.Item("AcCompanyID").ToString(), lvSqlConnection)
                End Try

                ' This is the single advance for a store that was locked and processed.
                lvIndex += 1

            End While

        End If

        Return lvResult.ToString

    End Function

    ''' <summary>
    ''' Does the same as the CalteVan run for Lazada stores. Each order's invoice is created in its
    ''' own transaction. For companies whose GST country is SGP, each new invoice then gets its line
    ''' tax and document totals recomputed, is saved, and is posted.
    ''' </summary>
    Public Function DoProcess_Generate_Lazada_CusInvoice(ByVal paramConnection As SqlConnection) As String

        Dim lvSqlConnection As SqlConnection = paramConnection

        'Configuration 
        Dim lvCustomerID As String = String.Empty
        Dim lvOrderID As String = String.Empty
        Dim lvPrefix As String = String.Empty
        Dim lvSqlDataTable_Lazada As New DataTable

        ' The second store table is filtered the same way as the first: active stores set to
        ' invoice completed orders.
        Using lvSqlDataAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM AcLazadaStore WHERE IsActive = 'Y' AND AcLazadaStoreID IS NOT NULL AND IsGenerateCusInvoiceforCompleted = 'Y'", lvSqlConnection)
            lvSqlDataAdapter.Fill(lvSqlDataTable_Lazada)
            Application.DoEvents()
        End Using

        Dim lvIndex As Integer = 0
        Dim lvResult As New StringBuilder

        Dim lvMatchingCount As Integer = 0
        Dim lvDT_GetCountMatching As New DataTable

        ' As in the first run, this count is global, and a zero count skips every store.
        Using lvSqlDataAdapter As New SqlClient.SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcLazadaOrderStatus WHERE IsSelectedForInvoice = 'Y'", lvSqlConnection)
            lvSqlDataAdapter.Fill(lvDT_GetCountMatching)
            Application.DoEvents()
        End Using

        For Each lvDR_CountMatching As DataRow In lvDT_GetCountMatching.Rows
            lvMatchingCount = lvDR_CountMatching.Item("Result")
        Next

        If lvMatchingCount > 0 Then

            ' The same advance-once rule as the first loop applies to lvIndex here.
            While lvIndex < lvSqlDataTable_Lazada.Rows.Count

                Dim lvDataRow_Lazada As DataRow = lvSqlDataTable_Lazada.Rows(lvIndex)
                Dim lvLZD As New SmartLazadaOPStore(lvDataRow_Lazada)

                ' The window is derived the same way from LZD_InvoiceGeneratedFromDays. For
                ' example, 3 gives midnight three days ago through 23:59:59 today.
                Dim lvLZD_InvoiceGenerateFromDays As Integer = Convert.ToInt32(lvDataRow_Lazada.Item("LZD_InvoiceGeneratedFromDays") * -1)
                Dim lvOrderDateFrom As Date = Now.Date.AddDays(lvLZD_InvoiceGenerateFromDays)

                Dim lvDT_CheckLock As New DataTable

                Using lvSQLCmd As New SqlClient.SqlCommand("SELECT 1 AS Result FROM AcLazadaStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcLazadaStoreID = @AcLazadaStoreID AND AcCompanyID = @AcCompanyID", lvSqlConnection)

                    lvSQLCmd.CommandType = CommandType.Text
                    lvSQLCmd.CommandTimeout = 600

                    lvSQLCmd.Parameters.AddWithValue("@AcLazadaStoreID", lvLZD.AcLazadaStoreID)
                    lvSQLCmd.Parameters.AddWithValue("@AcCompanyID", lvDataRow_Lazada.Item("AcCompanyID").ToString)
                    lvSQLCmd.ExecuteNonQuery()

                    Dim lvSqlDataAdapt As New SqlClient.SqlDataAdapter(lvSQLCmd)
                    lvSqlDataAdapt.Fill(lvDT_CheckLock)

                    Application.DoEvents()
                End Using

                ' Same per-store lock as in the CalteVan run. A store already flagged is skipped,
                ' and the flag is cleared in a Finally block after its orders have been handled.
                If lvDT_CheckLock.Rows.Count > 0 Then
                    lvIndex += 1
                    Continue While
                Else

                    'Do Lock Generate Invoice 
                    DoLockGenerateInvoice("LAZADA", "Y", lvLZD.AcLazadaStoreID, lvDataRow_Lazada.Item("AcCompanyID").ToString(), lvSqlConnection)


                End If

                Try
                'Customer Invoice Setting
                lvPrefix = String.Empty
                If IsDBNull(lvDataRow_Lazada.Item("LZD_CusInvoicePrefixSetting").ToString()) = False AndAlso lvDataRow_Lazada.Item("LZD_CusInvoicePrefixSetting").ToString() <> String.Empty Then
                    If lvDataRow_Lazada.Item("LZD_CusInvoicePrefixSetting").ToString() = "ORDER_ID" Then
                        lvPrefix = String.Empty
                    Else
                        If IsDBNull(lvDataRow_Lazada.Item("LZD_CusInvoiceDocumentPrefix").ToString()) = False AndAlso lvDataRow_Lazada.Item("LZD_CusInvoiceDocumentPrefix").ToString() <> String.Empty Then
                            lvPrefix = lvDataRow_Lazada.Item("LZD_CusInvoiceDocumentPrefix").ToString()
                        End If
                    End If
                End If


                Dim lvDataTable_Order As New DataTable

                ' The orders come back with LZD_OrderId and CustomerID columns, which are read in
                ' the order loop.
                Using lvSqlCommand As New SqlClient.SqlCommand("pfMarketplaceLazadaGetUnmatchedOrders", lvSqlConnection)
                    lvSqlCommand.CommandType = CommandType.StoredProcedure
                    lvSqlCommand.CommandTimeout = 600
                    lvSqlCommand.Parameters.AddWithValue("@AcCompanyID", lvDataRow_Lazada.Item("AcCompanyID").ToString())
                    lvSqlCommand.Parameters.AddWithValue("@AcLazadaStoreID", lvLZD.AcLazadaStoreID)
                    lvSqlCommand.Parameters.AddWithValue("@OrderDateFrom", lvOrderDateFrom)

                    lvSqlCommand.Parameters.AddWithValue("@OrderDateTo", New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59))


                    lvSqlCommand.ExecuteNonQuery()

                    Dim lvSqlDataAdapter As New SqlClient.SqlDataAdapter(lvSqlCommand)
                    lvSqlDataAdapter.Fill(lvDataTable_Order)

                    Application.DoEvents()
                End Using

                Dim lvCountryID As String = String.Empty
                Dim lvCompanyID As String = lvDataRow_Lazada.Item("AcCompanyID").ToString


                ' The GST country is looked up once per store, by the store's company, before the
                ' order loop. It is then compared with "SGP" for each order.
                lvCountryID = SmartGST.Instance(lvSqlConnection).GSTCountryID(lvCompanyID)


                For Each lvDataRow_Order As DataRow In lvDataTable_Order.Rows
                    If (lvDataRow_Order("LZD_OrderId").ToString <> String.Empty) And (lvDataRow_Order("CustomerID").ToString <> String.Empty) Then

                        lvCustomerID = lvDataRow_Order("CustomerID").ToString
                        lvOrderID = lvDataRow_Order("LZD_OrderId").ToString

                        ' The transaction variable is declared inside the loop, so each order
                        ' starts with Nothing. The rollback only ever touches the transaction
                        ' begun for that order.
                        Dim lvSQLTransaction As SqlTransaction = Nothing

                        Try
                            ' While a local transaction is open on the connection, SqlClient
                            ' requires every command on it to carry that transaction. That is why
                            ' the commit comes right after the procedure, before the match and
                            ' invoice queries below run without one.
                            lvSQLTransaction = lvSqlConnection.BeginTransaction
                            Using lvSQLCmd As New SqlClient.SqlCommand("pfMarketplaceLazadaOrderGenerateCustomerInvoice", lvSqlConnection)

                                lvSQLCmd.CommandType = CommandType.StoredProcedure
                                lvSQLCmd.CommandTimeout = 600
                                lvSQLCmd.Transaction = lvSQLTransaction

                                lvSQLCmd.Parameters.AddWithValue("@OrderID", lvOrderID)
                                lvSQLCmd.Parameters.AddWithValue("@AcCompanyID", lvDataRow_Lazada.Item("AcCompanyID").ToString())
                                lvSQLCmd.Parameters.AddWithValue("@StoreID", lvLZD.AcLazadaStoreID)
                                lvSQLCmd.Parameters.AddWithValue("@CustomerID", lvCustomerID)
                                lvSQLCmd.Parameters.AddWithValue("@AcDocumentDID", "2060")
                                lvSQLCmd.Parameters.AddWithValue("@Prefix", lvPrefix)
                                lvSQLCmd.ExecuteNonQuery()
                                lvSQLTransaction.Commit()

                            End Using

                        Catch ex As Exception

                            ' A failure rolls back only this order's invoice. The exception is not
                            ' rethrown, so the loop moves on to the SGP step and then to the next
                            ' order, and the store lock is still cleared by the Finally.
                            If lvSQLTransaction IsNot Nothing Then
                                lvSQLTransaction.Rollback()
                            End If

                        End Try


                        '20241007 - Set ITemGSTPercent & ItemUnitPriceWithoutGST 
                        If lvCountryID.Equals("SGP") Then

                            ' The SGP step runs whether the generate call committed or rolled
                            ' back. It depends on finding a match row for the order.
                            Dim lvCusInvoiceMID As String = String.Empty

                            Dim lvDT_MatchingDocument As New DataTable
                            ' The invoice id is found through the marketplace match table, keyed
                            ' by the order id and the channel code. TOP 1 without an ORDER BY
                            ' takes an arbitrary row when several rows match.
                            Using lvCMD As New SqlClient.SqlCommand("SELECT TOP 1 DocumentNo FROM AcDocumentMatchMarketPlace WHERE DocumentType = 'Customer Invoice' AND AcDocumentChannelOrderID = @AcDocumentChannelOrderID AND AcDocumentChannelID = 'LAZADA'", lvSqlConnection)
                                lvCMD.Parameters.AddWithValue("@AcDocumentChannelOrderID", lvOrderID)
                                ' ExecuteScalar returns Nothing when no row matches, for example
                                ' after a rollback or when the procedure created no invoice.
                                If lvCMD.ExecuteScalar IsNot Nothing Then
                                    lvCusInvoiceMID = lvCMD.ExecuteScalar.ToString
                                Else
                                    lvCusInvoiceMID = ""
                                    ' Continue For skips the rest of this order only. The store
                                    ' loop and the lock are unaffected.
                                    Continue For
                                End If
                            End Using

                            Dim lvDT_CusInvoiceM As New DataTable("AcCusInvoiceM")
                            Dim lvDT_CusInvoiceD As New DataTable("AcCusInvoiceD")

                            ' The DocumentNo from the match table is used as the AcCusInvoiceMID
                            ' key for both the header query and the detail query.
                            Dim lvSQLCmd_DeclarationM As New SqlClient.SqlCommand("SELECT * FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @AcCusInvoiceMID", lvSqlConnection)
                            lvSQLCmd_DeclarationM.Parameters.AddWithValue("AcCusInvoiceMID", lvCusInvoiceMID)

                            Dim lvDA = New SqlDataAdapter()
                            lvDA.SelectCommand = lvSQLCmd_DeclarationM
                            ' SqlCommandBuilder derives UPDATE statements from SELECT *, which
                            ' requires the result to include a primary key. Without the builder,
                            ' the Update calls below would have no command for modified rows.
                            Dim lvBuilder = New SqlCommandBuilder(lvDA)
                            lvDA.Fill(lvDT_CusInvoiceM)

                            Dim lvSQLCmd_DeclarationD As New SqlClient.SqlCommand("SELECT * FROM AcCusInvoiceD WHERE AcCusInvoiceMID = @AcCusInvoiceMID", lvSqlConnection)
                            lvSQLCmd_DeclarationD.Parameters.AddWithValue("AcCusInvoiceMID", lvCusInvoiceMID)

                            Dim lvDA_D = New SqlDataAdapter()
                            lvDA_D.SelectCommand = lvSQLCmd_DeclarationD
                            Dim lvBuilder_D = New SqlCommandBuilder(lvDA_D)
                            lvDA_D.Fill(lvDT_CusInvoiceD)

                            ' If no header row exists for the id, nothing is recomputed, saved or
                            ' posted for this order.
                            For Each lvDR As DataRow In lvDT_CusInvoiceM.Rows

                                For Each lvDRD As DataRow In lvDT_CusInvoiceD.Rows

                                    Dim lvAcTaxID As String = lvDRD.Item("AcTaxID").ToString
                                    ' The GST percent comes from the line's tax code as of the
                                    ' header's DocumentDate. It is written to the line before the
                                    ' calculator uses it.
                                    Dim lvItemGSTPercent As Decimal = SmartGST.Instance(lvSqlConnection).TaxPercent(lvAcTaxID, Convert.ToDateTime(lvDR.Item("DocumentDate")))
                                    lvDRD.Item("ItemGSTPercent") = lvItemGSTPercent
                                    Dim lvItemUnitPriceInput As Decimal = Convert.ToDecimal(lvDRD.Item("ItemUnitPriceInput"))
                                    Dim lvItemQuantity As Decimal = Convert.ToDecimal(lvDRD.Item("ItemQuantity"))
                                    Dim lvItemDiscountType As String = lvDRD.Item("ItemDiscountType").ToString
                                    Dim lvItemCurrencyRate As Decimal = Convert.ToDecimal(lvDRD.Item("ItemCurrencyRate"))
                                    ' Flag columns count as true only for 'Y'. Any other value,
                                    ' including DBNull (which converts to an empty string), counts
                                    ' as false.
                                    Dim lvItemIsGSTInclusive As Boolean = lvDRD.Item("ItemIsGSTInclusive").ToString.Equals("Y")

                                    ' The detail calculator combines the line's price, quantity,
                                    ' discount type, rate, inclusive flag and percent with the
                                    ' header's GST, SLT and SVT switches. Only
                                    ' ItemUnitPriceWithoutGST is taken back from it.
                                    Dim lvDetailCalculator As New SmartCusInvoiceDetailCalculator(lvItemUnitPriceInput, lvItemQuantity, lvItemDiscountType, lvItemCurrencyRate, lvDR.Item("IsEnableGST").ToString.Equals("Y"), lvItemIsGSTInclusive,
                                                                                                lvItemGSTPercent, lvDR.Item("IsEnableSLT").ToString.Equals("Y"), lvDR.Item("IsEnableSVT").ToString.Equals("Y"), "")
                                    lvDRD.Item("ItemUnitPriceWithoutGST") = lvDetailCalculator.ItemUnitPriceWithoutGST


                                Next

                                Dim lvDocumentDiscountType As String = lvDR.Item("DocumentDiscountType").ToString
                                Dim lvCurrencyRate As Decimal = Convert.ToDecimal(lvDR.Item("CurrencyRate"))
                                Dim lvIsDocumentRoundCent As Boolean = lvDR.Item("IsRoundCent").ToString.Equals("Y")


                                ' The master calculator reads the whole detail table, including
                                ' the values just written by the line loop, so that loop must stay
                                ' before this line. The literal True is passed through unchanged.
                                Dim lvMasterCalculator As New SmartCusInvoiceMasterCalculator(lvDT_CusInvoiceD, lvDocumentDiscountType, lvCurrencyRate, lvDR.Item("IsEnableGST").ToString.Equals("Y"), lvDR.Item("IsEnableSLT").ToString.Equals("Y"), lvDR.Item("IsEnableSVT").ToString.Equals("Y"), True, lvIsDocumentRoundCent)
                                ' Every document total, including DocumentDiscountType, is
                                ' overwritten from the calculator. Values the procedure stored
                                ' earlier are replaced by these recomputed ones.
                                lvDR.Item("DocumentItemGrossTotal") = lvMasterCalculator.DocumentItemGrossTotal
                                lvDR.Item("DocumentItemDiscountTotal") = lvMasterCalculator.DocumentItemDiscountTotal
                                lvDR.Item("DocumentItemTotalPrice") = lvMasterCalculator.DocumentItemTotalPrice
                                lvDR.Item("DocumentDiscountType") = lvMasterCalculator.DocumentDiscountType
                                lvDR.Item("DocumentDiscountAmount") = lvMasterCalculator.DocumentDiscountAmount
                                lvDR.Item("DocumentNetAmount") = lvMasterCalculator.DocumentNetAmount
                                lvDR.Item("DocumentCentBalance") = lvMasterCalculator.DocumentCentBalance
                                lvDR.Item("DocumentFinalAmount") = lvMasterCalculator.DocumentFinalAmount
                                lvDR.Item("DocumentItemGrossTotalWithGST") = lvMasterCalculator.DocumentItemGrossTotalWithGST
                                lvDR.Item("DocumentItemGrossTotalWithoutGST") = lvMasterCalculator.DocumentItemGrossTotalWithoutGST
                                lvDR.Item("DocumentItemDiscountAmountWithGST") = lvMasterCalculator.DocumentItemDiscountAmountWithGST
                                lvDR.Item("DocumentItemDiscountAmountWithoutGST") = lvMasterCalculator.DocumentItemDiscountAmountWithoutGST
                                lvDR.Item("DocumentItemTotalPriceWithGST") = lvMasterCalculator.DocumentItemTotalPriceWithGST
                                lvDR.Item("DocumentItemTotalPriceWithoutGST") = lvMasterCalculator.DocumentItemTotalPriceWithoutGST
                                lvDR.Item("DocumentItemGSTAmount") = lvMasterCalculator.DocumentItemGSTAmount
                                lvDR.Item("DocumentItemLocalGSTAmount") = lvMasterCalculator.DocumentItemLocalGSTAmount
                                lvDR.Item("DocumentLocalItemGrossTotal") = lvMasterCalculator.DocumentLocalItemGrossTotal
                                lvDR.Item("DocumentLocalItemGrossTotalWithGST") = lvMasterCalculator.DocumentLocalItemGrossTotalWithGST
                                lvDR.Item("DocumentLocalItemGrossTotalWithoutGST") = lvMasterCalculator.DocumentLocalItemGrossTotalWithoutGST
                                lvDR.Item("DocumentLocalItemDiscountTotalWithGST") = lvMasterCalculator.DocumentLocalItemDiscountTotalWithGST
                                lvDR.Item("DocumentLocalItemDiscountTotalWithoutGST") = lvMasterCalculator.DocumentLocalItemDiscountTotalWithoutGST
                                lvDR.Item("DocumentLocalItemTotalPrice") = lvMasterCalculator.DocumentLocalItemTotalPrice
                                lvDR.Item("DocumentLocalDiscountAmount") = lvMasterCalculator.DocumentLocalDiscountAmount
                                lvDR.Item("DocumentLocalNetAmount") = lvMasterCalculator.DocumentLocalNetAmount
                                lvDR.Item("DocumentLocalCentBalance") = lvMasterCalculator.DocumentLocalCentBalance
                                lvDR.Item("DocumentLocalFinalAmount") = lvMasterCalculator.DocumentLocalFinalAmount
                                ' The header is saved before the details, and only after all
                                ' totals are set. Update writes only rows whose state has changed.
                                lvDA.Update(lvDT_CusInvoiceM)
                                lvDA_D.Update(lvDT_CusInvoiceD)

                                ' Posting runs after both saves, so the procedure sees the
                                ' recomputed totals. It runs once for each header row found.
                                Using lvSQLCmd_Declaration As New SqlClient.SqlCommand("pfPostCusInvoice", lvSqlConnection)

                                    lvSQLCmd_Declaration.CommandType = CommandType.StoredProcedure
                                    lvSQLCmd_Declaration.CommandTimeout = 600
                                    With lvSQLCmd_Declaration
                                        .Parameters.AddWithValue("@DocumentNumber", lvCusInvoiceMID)
                                        .ExecuteNonQuery()
                                        System.Windows.Forms.Application.DoEvents()

                                    End With

                                End Using

                            Next

                        End If


                    End If
                Next


                Finally
                '' Do UNLock Generate Invoice
                DoLockGenerateInvoice("LAZADA", "N", lvLZD.AcLazadaStoreID, lvDataRow_Lazada.Item("AcCompanyID").ToString(), lvSqlConnection)
                End Try


                ' This is the single advance for a store that was locked and processed.
                lvIndex += 1

            End While
        End If

        Return lvResult.ToString

    End Function

End Class

' Downloads item, product and order changes for each store that is flagged for automatic download.
' Each routine runs the same path: it reads the matching store rows, builds a manager and helper
' per store that share the form's pbarMaster and lblProgress, collects remote IDs from the list
' calls, and passes them to a batch download-and-save call. Every routine uses one StringBuilder
' for errors. A store that throws adds its message and the loop moves on to the next store. The
' text that builds up is returned, and it is empty when nothing was recorded. The item path can
' then run matching procedures, and the order path asks for its IDs in date windows of at most 30
' days.
Imports FlexCel.Core
Imports FlexCel.Report
Imports FlexCel.Render
Imports FlexCel.Pdf
Imports FlexCel.XlsAdapter
Imports DevExpress.XtraEditors
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports System.Data.SqlClient
Imports System.Data
Imports System.Text
Imports CsvHelper
Imports CsvHelper.Configuration
Imports System.Net.Http
Imports Newtonsoft.Json
Imports DevExpress.XtraSplashScreen
Imports ValbeRo.CalteVanERP.POCO
Imports ValbeRo.CalteVanERP

Partial Public Class SmartSyncManager


    ''' <summary>
    ''' The store query runs outside the Try, so a failure there goes to the caller and is not added
    ''' to the returned text.
    ''' </summary>
    Public Async Function DoProcess_Download_CalteVanERP_Items_Delta(ByVal paramConnection As SqlConnection) As Task(Of String)
        Dim cConnection As SqlConnection
        Dim strErrorMessage As New StringBuilder

        cConnection = paramConnection

        Dim dtStore As New DataTable
        ' Only active stores that have an ID and are opted in to item download are read. With zero
        ' rows the loop is skipped and an empty string is returned.
        Using mySQLAdapter As New SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND IsAutoDownloadItems = 'Y'", cConnection)
            mySQLAdapter.Fill(dtStore)
            Application.DoEvents()
        End Using

        For i = 0 To dtStore.Rows.Count - 1
            Dim dRowStore As DataRow = dtStore.Rows(i)
            ' The manager and helper are built again from each row, so each store's calls work
            ' from that store's own data.
            Dim sgeStore As New SmartCalteVanERPStore(dRowStore)

            ' Create CalteVanERP manager with store data
            Dim manager As New SmartCalteVanERPManager(sgeStore, paramConnection)
            ' Create helper instance with SG Manager and progress controls
            Dim sgeHelper As New SmartCalteVanERPHelper(manager, lblProgress, pbarMaster)

            Dim strOrderList As New List(Of GetOrderList_ResponseParam)
            Dim strItemIDList As New List(Of String)

            ' Each store has its own Try, so one store that fails records its message and does not
            ' stop the stores after it.
            Try
                ' Page through item list and download/save items by ID (minimal fields)
                Dim itemCount As Integer = 0
                Dim itemList As New List(Of GetItemList_ResponseParam.Item_List)

                'items
                itemList = Await sgeHelper.GetCalteVanERP_ItemList(sgeStore, paramConnection)
                itemCount = itemList.Count

                ' IDs are kept in list order, and duplicates are not removed.
                For Each Item In itemList
                    strItemIDList.Add(Item.item_id)
                Next

                pbarMaster.Properties.Maximum = itemCount
                Application.DoEvents()

                ' A Progress created on the UI thread captures that thread's synchronization
                ' context, so this callback updates the controls there.
                Dim prog1 As New Progress(Of Integer)(
                    Sub(value)
                        pbarMaster.Position = value
                        lblProgress.Text = $"Processing... {value}%"
                        Application.DoEvents()
                    End Sub)

                ' The shared error builder goes to the helper, so per-item messages and per-store
                ' messages end up in one returned string.
                Dim resultItemIDList = Await sgeHelper.BatchDownloadAndSaveItemByIDAsync(sgeStore, strItemIDList, prog1, paramConnection, strErrorMessage)

                'below are standard data process for SmartMartketPlace Box set up
                If dRowStore.Item("IsMatchWithStockID").ToString() = "Y" Then
                    Using SQLCmd As New SqlCommand("pfMarketplaceCalteVanERPItemMatchStock", cConnection)
                        SQLCmd.CommandType = CommandType.StoredProcedure
                        SQLCmd.CommandTimeout = 600
                        With SQLCmd.Parameters
                            ' The company ID is sent as the text of the store row's value.
                            .AddWithValue("AcCompanyID", dRowStore.Item("AcCompanyID").ToString)
                            .AddWithValue("AcCalteVanERPStoreID", sgeStore.AcCalteVanERPStoreID)
                        End With
                        SQLCmd.ExecuteNonQuery()
                    End Using
                End If
                If dRowStore.Item("IsMatchWithBarcode").ToString() = "Y" Then
                    Using SQLCmd As New SqlCommand("pfMarketplaceCalteVanERPItemMatchBarcode", cConnection)
                        SQLCmd.CommandType = CommandType.StoredProcedure
                        SQLCmd.CommandTimeout = 600
                        With SQLCmd.Parameters
                            .AddWithValue("AcCompanyID", dRowStore.Item("AcCompanyID").ToString)
                            .AddWithValue("AcCalteVanERPStoreID", sgeStore.AcCalteVanERPStoreID)
                        End With
                        SQLCmd.ExecuteNonQuery()
                    End Using
                End If

            Catch ex As Exception
                strErrorMessage.AppendLine(ex.Message)
            End Try
        Next

        Return strErrorMessage.ToString
    End Function
    ''' <summary>
    ''' Follows the same per-store flow as the item download, without the matching procedures.
    ''' </summary>
    Public Async Function DoProcess_Download_CalteVanERP_Products_Delta(ByVal paramConnection As SqlConnection) As Task(Of String)
        Dim cConnection As SqlConnection
        Dim strErrorMessage As New StringBuilder

        cConnection = paramConnection

        Dim dtStore As New DataTable
        Using mySQLAdapter As New SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND IsAutoDownloadProducts = 'Y'", cConnection)
            mySQLAdapter.Fill(dtStore)
            Application.DoEvents()
        End Using

        For i = 0 To dtStore.Rows.Count - 1
            Dim dRowStore As DataRow = dtStore.Rows(i)
            Dim sgeStore As New SmartCalteVanERPStore(dRowStore)

            ' Create CalteVanERP manager with store data
            Dim manager As New SmartCalteVanERPManager(sgeStore, paramConnection)
            ' Create helper instance with SG Manager and progress controls
            Dim sgeHelper As New SmartCalteVanERPHelper(manager, lblProgress, pbarMaster)

            Try
                ' Page through product list and download/save products by ID (minimal fields)
                Dim productList As New List(Of GetProductList_ResponseParam.Product_List)

                'products
                productList = Await sgeHelper.GetCalteVanERP_ProductList(sgeStore, paramConnection)

                Dim productCount As Integer = 0
                Dim strProductIDList As New List(Of String)

                For Each product In productList
                    strProductIDList.Add(product.product_id)
                Next

                ' The count comes from the ID list, which holds one entry per product returned.
                productCount = strProductIDList.Count
                pbarMaster.Properties.Maximum = productCount
                Application.DoEvents()

                Dim prog1 As New Progress(Of Integer)(
                    Sub(value)
                        pbarMaster.Position = value
                        lblProgress.Text = $"Processing... {value}%"
                        Application.DoEvents()
                    End Sub)
                Dim resultProductIDList = Await sgeHelper.DownloadAndSaveProductByIDListAsync(sgeStore, strProductIDList, prog1, paramConnection, strErrorMessage)
            Catch ex As Exception
                strErrorMessage.AppendLine(ex.Message)
            End Try
        Next

        Return strErrorMessage.ToString
    End Function
    ''' <summary>
    ''' Orders are gathered over a window that starts a set number of days back and is split into
    ''' requests of at most 30 days each.
    ''' </summary>
    Public Async Function DoProcess_Download_CalteVanERP_Orders_Delta(ByVal paramConnection As SqlConnection) As Task(Of String)
        Dim cConnection As SqlConnection
        ' This is captured once, before any store runs, and is the upper bound for every store.
        ' Orders placed after this moment wait for the next run.
        Dim lastRunDateTime As DateTime = DateTime.Now
        Dim strErrorMessage As New StringBuilder

        cConnection = paramConnection

        Dim dtStore As New DataTable
        Using mySQLAdapter As New SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND IsAutoDownloadOrders = 'Y'", cConnection)
            mySQLAdapter.Fill(dtStore)
            Application.DoEvents()
        End Using

        ' Declared outside the loop so the Catch can name the store. "Unknown" shows only when the
        ' current row's store object has not been built.
        Dim currentStore As SmartCalteVanERPStore = Nothing

        For i = 0 To dtStore.Rows.Count - 1
            currentStore = Nothing
            Try
                Dim dRowStore As DataRow = dtStore.Rows(i)
                currentStore = New SmartCalteVanERPStore(dRowStore)

                ' With SGE_OrderDownloadFromDays = 45, dayRange is -45 and the start is midnight
                ' 45 days before today.
                Dim dayRange As Integer = Convert.ToInt32(dRowStore("SGE_OrderDownloadFromDays") * -1)
                Dim lastRunDate As DateTime = Now.Date.AddDays(dayRange)
                ' The first start is kept here because lastRunDate moves forward inside the loop
                ' below.
                Dim orderFromDate As DateTime = lastRunDate

                'orders
                Dim orderList As New List(Of GetOrderList_ResponseParam.Order_List)

                ' Create CalteVanERP manager with store data
                Dim manager As New SmartCalteVanERPManager(currentStore, paramConnection)
                ' Create helper instance with SG Manager and progress controls
                Dim sgeHelper As New SmartCalteVanERPHelper(manager, lblProgress, pbarMaster)

                ' Page through order list and download/save orders by ID
                Dim strOrderIDList As New List(Of String)
                Dim count As Integer = 0

                ' For 45 days back, the first window runs from the start to 29 days 23:59:59
                ' later. The next window starts at day 30 and is cut to lastRunDateTime. Moving
                ' one second past that ends the loop.
                While lastRunDate <= lastRunDateTime
                    ' Backend API has a limit of 30 days per request
                    Dim toDate As DateTime = lastRunDate.AddDays(30).AddSeconds(-1)
                    If toDate > lastRunDateTime Then
                        toDate = lastRunDateTime
                    End If
                    orderList = Await sgeHelper.GetCalteVanERP_OrderList(lastRunDate, toDate, currentStore, cConnection)
                    ' Stepping one second past the previous end keeps the windows back to back
                    ' without sharing an end second.
                    lastRunDate = toDate.AddSeconds(1)

                    ' An order returned by more than one window would be added more than once,
                    ' because IDs are not checked for duplicates.
                    For Each order In orderList
                        strOrderIDList.Add(order.order_id)
                    Next

                    count += orderList.Count

                End While
                ' The position is reset because the previous store may have left the bar advanced.
                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = count
                Application.DoEvents()

                Dim prog1 As New Progress(Of Integer)(
                    Sub(value)
                        pbarMaster.Position = value
                        lblProgress.Text = $"Processing... {value}%"
                        Application.DoEvents()
                    End Sub)

                ' The full covered range, from the first start to the captured run time, goes
                ' along with the IDs.
                Dim resultSavedOrders = Await sgeHelper.DownloadAndSaveOrderByIDAsync(currentStore, strOrderIDList, prog1, cConnection, strErrorMessage, orderFromDate, lastRunDateTime)

            Catch ex As Exception
                ' The store description is added when the store object exists. "Unknown" appears
                ' only when building it failed.
                strErrorMessage.AppendLine($"[Store {If(currentStore IsNot Nothing, currentStore.AcCalteVanERPStoreDesc, "Unknown")}] {ex.Message}")
            End Try
        Next

        ' The bar is marked complete after all stores have run, whether or not errors were
        ' collected.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        Return strErrorMessage.ToString

    End Function

End Class

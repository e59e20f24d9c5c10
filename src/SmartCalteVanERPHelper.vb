Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports ValbeRo.CalteVanERP
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports ValbeRo.CalteVanERP.POCO


''' <summary>
''' Downloads item, product and order data from the CalteVan ERP web API through a
''' SmartCalteVanERPManager and stores it in SQL Server over a connection the caller supplies. List
''' methods page through results 100 at a time until a reply stops reporting more. The incremental
''' list methods bound each request with GetLatestModifiedDate and keep only records whose MD5,
''' checked against shared per-kind dictionaries, is new or changed. The by-ID methods fetch
''' details, turn each record into SymeTra-generated EXEC text, group that text into batches and run
''' each batch as one command. Progress goes to the label and bar passed to the constructor, with
''' DoEvents keeping the form repainting.
''' </summary>
Public Class SmartCalteVanERPHelper

    ''' <summary>
    ''' Status label whose Text every download and save loop overwrites. Because it is a WinForms
    ''' control, it may only be touched on the thread that created it, so every method here that
    ''' writes to it has to run on that thread.
    ''' </summary>
    Private lblProgress As DevExpress.XtraEditors.LabelControl
    ''' <summary>
    ''' Progress bar used only by the three batch-save methods. Each of them sets Maximum to the
    ''' batch count times the batch size, then moves Position forward by one batch size before each
    ''' batch runs.
    ''' </summary>
    Private pbarMaster As DevExpress.XtraEditors.ProgressBarControl

    ''' <summary>
    ''' Every web API call in this class goes through this manager. When its RequestDebugInfo is not
    ''' Nothing, it is read to capture the raw reply JSON.
    ''' </summary>
    Private myCalteVanERPManager As SmartCalteVanERPManager

    ''' <summary>
    ''' Only stores the three references and checks none of them, so a Nothing manager or control
    ''' fails later, at the first method that uses it.
    ''' </summary>
    Public Sub New(paramCalteVanERPManager As CalteVanERP.SmartCalteVanERPManager, paramlblProgress As DevExpress.XtraEditors.LabelControl, parampbarMaster As DevExpress.XtraEditors.ProgressBarControl)
        myCalteVanERPManager = paramCalteVanERPManager
        lblProgress = paramlblProgress
        pbarMaster = parampbarMaster
    End Sub

    ''' <summary>
    ''' Fetches every product page with no filter, starting at page 1 with 100 per page, and returns
    ''' the raw page responses rather than a flattened product list. A page is appended before its
    ''' more flag is checked, so the final page is always included, even when its response is
    ''' Nothing. Example: pages 1 and 2 report more and page 3 does not, so three responses come
    ''' back and the label last reads 3 page(s).
    ''' </summary>
    Public Function GetCalteVanERPProductList(myStore As SmartCalteVanERPStore) As System.Collections.Generic.List(Of CalteVanERP.POCO.GetProductList_ResponseParam)
        Dim iProduct As Integer = 1
        Dim iLimit As Integer = 100
        Dim objectList As New System.Collections.Generic.List(Of CalteVanERP.POCO.GetProductList_ResponseParam)

        Dim myHasMoreRecords = True
        Try
            While myHasMoreRecords
                ' Passes Nothing in the position where GetCalteVanERP_ProductList passes its
                ' update-date filter object.
                Dim myResponse = myCalteVanERPManager.GetProductList(iProduct, iLimit, Nothing)
                objectList.Add(myResponse)
                lblProgress.Text = $"Downloading product list from CalteVan ERP [{myStore.AcCalteVanERPStoreDesc}] [{iProduct} page(s) retrieved]..."
                ' DoEvents lets the form repaint the label and handle input between blocking API
                ' calls. It also lets user actions run re-entrantly while this loop is paused
                ' here.
                System.Windows.Forms.Application.DoEvents()
                If myResponse.response IsNot Nothing AndAlso myResponse.response.more Then
                    iProduct += 1
                Else
                    myHasMoreRecords = False
                End If
            End While
        Catch ex As Exception
            myHasMoreRecords = False
            ' A bare Throw rethrows the same exception with its stack trace intact, and the pages
            ' collected so far are dropped along with the local list.
            Throw
        End Try

        Return objectList
    End Function

    ''' <summary>
    ''' Runs the full paging loop twice, first with the last-updated argument set to yes and then to
    ''' no, and restarts at page 1 for each pass. The raw page responses from both passes are
    ''' concatenated into one list. Unlike the product version, a Nothing reply or Nothing response
    ''' ends the current pass without being added.
    ''' </summary>
    Public Function GetCalteVanERPItemList(myStore As SmartCalteVanERPStore) As System.Collections.Generic.List(Of CalteVanERP.POCO.GetItemList_ResponseParam)
        Dim iLimit As Integer = 100
        Dim objectList As New System.Collections.Generic.List(Of CalteVanERP.POCO.GetItemList_ResponseParam)
        Dim arrayLastedUpdated_Items As String() = {"yes", "no"}

        For Each last_updated_items As String In arrayLastedUpdated_Items
            Dim iItem As Integer = 1
            Dim myHasMoreRecords = True
            Try
                While myHasMoreRecords
                    ' The empty strings fill the other filter arguments, including the two date
                    ' positions that GetCalteVanERP_ItemList fills with its update window.
                    Dim myResponse = myCalteVanERPManager.GetItemList(
                                                                       iItem,
                                                                       iLimit,
                                                                       "",
                                                                       "",
                                                                       last_updated_items,
                                                                       "",
                                                                       ""
                                                                       )
                    If myResponse IsNot Nothing AndAlso myResponse.response IsNot Nothing Then
                        objectList.Add(myResponse)
                        ' iItem counts the pages fetched in the current pass, so the label count
                        ' starts again from 1 when the second pass begins.
                        lblProgress.Text = $"Downloading items list from CalteVan ERP [{myStore.AcCalteVanERPStoreDesc}] [{iItem} page(s) retrieved]..."
                        System.Windows.Forms.Application.DoEvents()
                        If myResponse.response.more Then
                            iItem += 1
                        Else
                            myHasMoreRecords = False
                        End If
                    Else
                        myHasMoreRecords = False
                    End If
                End While
            Catch ex As Exception
                myHasMoreRecords = False
                Throw
            End Try
        Next

        Return objectList
    End Function

    ''' <summary>
    ''' Synchronous single-item counterpart of BatchDownloadAndSaveItemByIDAsync. It fetches one
    ''' item, builds the same item upsert EXEC, and runs it at once on paramConnection with a
    ''' 600-second timeout. Only the item row is written here; warehouse rows are not. CInt throws
    ''' on non-numeric paramItemID before any request is made. A Nothing reply or response skips the
    ''' save without error, and any exception propagates to the caller.
    ''' </summary>
    Public Sub DownloadAndSaveItemByID(paramStoreID As String, paramCompanyID As String, paramItemID As String, paramConnection As System.Data.SqlClient.SqlConnection)
        Dim myResponse As New GetItemByID_ResponseParam
        Dim lastResponseJson As String = String.Empty
        Try
            myResponse = myCalteVanERPManager.GetItemByID(CInt(paramItemID))
            ' The JSON stored for the item is whatever the manager's debug info holds after the
            ' GetItemByID call. It is saved whole in JSONResult.
            If myCalteVanERPManager.RequestDebugInfo IsNot Nothing Then
                lastResponseJson = myCalteVanERPManager.RequestDebugInfo.LastResponseJson
            End If
            If Not (myResponse Is Nothing OrElse myResponse.response Is Nothing) Then
                Dim getItemByIDResponse As GetItemByID_ResponseParam.GetItemByIDResponse = myResponse.response
                ' Each @Name in the template is matched by the SetParameter call of the same name,
                ' and GenerateScript(False) yields the text that actually runs. Adding a column
                ' therefore means editing both the template string and the SetParameter calls.
                Dim myCommand As New SymeTra("EXEC dbo.pfMarketplaceCalteVanERPItemAddNewUpdateExists @AcCalteVanERPStoreID#s, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s, @SGE_Item_ID#n, @SGE_Item_Name#s, @SGE_iSKU#s, @SGE_Parent_iSKU#s, @SGE_iSKU_Item#s,@SGE_Image_URL#s, @SGE_Thumbnail_URL#s, @SGE_Full_Image_URL#s, @SGE_Cost_Price#n, @SGE_Price#n, @SGE_Dimension_Length#n, @SGE_Dimension_Width#n, @SGE_Dimension_Height#n, @SGE_Weight#n, @SGE_Weight_Title#s, @SGE_Weight_Unit#s, @SGE_TotalWarehouseQuantity_Available_Stock#n, @SGE_TotalWarehouseQuantity_Sellable_Stock#n, @SGE_TotalWarehouseQuantity_Non_Sellable_Stock#n, @SGE_TotalWarehouseQuantity_Allocated_Stock#n, @SGE_TotalWarehouseQuantity_Non_Sellable_Allocated_Stock#n, @SGE_TotalWarehouseQuantity_Campaign_Stock#n, @SGE_TotalWarehouseQuantity_Reserved_Stock#n, @SGE_Total_Available_Stock#n, @SGE_Is_Kit#s, @SGE_Status#s, @JSONResult#s, @AcUserID#s")
                myCommand.SetParameter("AcCalteVanERPStoreID", paramStoreID, True)
                myCommand.SetParameter("AcCompanyID", paramCompanyID, True)
                myCommand.SetParameter("AcStockID", String.Empty, True)
                myCommand.SetParameter("AcStockUOMID", String.Empty, True)
                myCommand.SetParameter("SGE_Item_ID", getItemByIDResponse.item_id)
                myCommand.SetParameter("SGE_Item_Name", getItemByIDResponse.item_name, True)
                myCommand.SetParameter("SGE_iSKU", getItemByIDResponse.isku, True)
                myCommand.SetParameter("SGE_Parent_iSKU", getItemByIDResponse.parent_isku, True)
                myCommand.SetParameter("SGE_iSKU_Item", getItemByIDResponse.isku_item, True)
                myCommand.SetParameter("SGE_Image_URL", getItemByIDResponse.image_url, True)
                myCommand.SetParameter("SGE_Thumbnail_URL", getItemByIDResponse.thumbnail_url, True)
                myCommand.SetParameter("SGE_Full_Image_URL", getItemByIDResponse.full_image_url, True)
                myCommand.SetParameter("SGE_Cost_Price", getItemByIDResponse.cost_price)
                myCommand.SetParameter("SGE_Price", getItemByIDResponse.price)
                ' Missing dimension or weight objects are written as zeros and empty strings, so
                ' every template parameter still receives a value.
                If getItemByIDResponse.dimension IsNot Nothing Then
                    myCommand.SetParameter("SGE_Dimension_Length", getItemByIDResponse.dimension.length)
                    myCommand.SetParameter("SGE_Dimension_Width", getItemByIDResponse.dimension.width)
                    myCommand.SetParameter("SGE_Dimension_Height", getItemByIDResponse.dimension.height)
                Else
                    myCommand.SetParameter("SGE_Dimension_Length", 0)
                    myCommand.SetParameter("SGE_Dimension_Width", 0)
                    myCommand.SetParameter("SGE_Dimension_Height", 0)
                End If
                If getItemByIDResponse.weight_class IsNot Nothing Then
                    myCommand.SetParameter("SGE_Weight", getItemByIDResponse.weight_class.weight)
                    myCommand.SetParameter("SGE_Weight_Title", getItemByIDResponse.weight_class.weight_title, True)
                    myCommand.SetParameter("SGE_Weight_Unit", getItemByIDResponse.weight_class.weight_unit, True)
                Else
                    myCommand.SetParameter("SGE_Weight", 0)
                    myCommand.SetParameter("SGE_Weight_Title", String.Empty, True)
                    myCommand.SetParameter("SGE_Weight_Unit", String.Empty, True)
                End If
                ' Each pass overwrites the same parameters, so when there are several totals
                ' entries the last one wins, the same entry the batch method picks with Last(). An
                ' empty collection leaves these seven parameters unset.
                For Each total_warehouse_qty In getItemByIDResponse.total_warehouse_quantity
                    myCommand.SetParameter("SGE_TotalWarehouseQuantity_Available_Stock", total_warehouse_qty.available_stock)
                    myCommand.SetParameter("SGE_TotalWarehouseQuantity_Sellable_Stock", total_warehouse_qty.sellable_stock)
                    myCommand.SetParameter("SGE_TotalWarehouseQuantity_Non_Sellable_Stock", total_warehouse_qty.non_sellable_stock)
                    myCommand.SetParameter("SGE_TotalWarehouseQuantity_Allocated_Stock", total_warehouse_qty.allocated_stock)
                    myCommand.SetParameter("SGE_TotalWarehouseQuantity_Non_Sellable_Allocated_Stock", total_warehouse_qty.non_sellable_allocated_stock)
                    myCommand.SetParameter("SGE_TotalWarehouseQuantity_Campaign_Stock", total_warehouse_qty.campaign_stock)
                    myCommand.SetParameter("SGE_TotalWarehouseQuantity_Reserved_Stock", total_warehouse_qty.reserved_stock)
                    myCommand.SetParameter("SGE_TotalWarehouseQuantity_Available_Stock", total_warehouse_qty.available_stock)
                Next
                myCommand.SetParameter("SGE_Total_Available_Stock", getItemByIDResponse.total_available_stock)
                ' Maps is_kit without regard to case: yes, Yes and YES all become Y, while Nothing
                ' or any other text becomes N.
                If getItemByIDResponse.is_kit IsNot Nothing AndAlso getItemByIDResponse.is_kit.ToUpper() = "YES" Then
                    myCommand.SetParameter("SGE_Is_Kit", "Y", True)
                Else
                    myCommand.SetParameter("SGE_Is_Kit", "N", True)
                End If
                myCommand.SetParameter("SGE_Status", getItemByIDResponse.status, True)
                myCommand.SetParameter("JSONResult", lastResponseJson, True)
                myCommand.SetParameter("AcUserID", "SMART", True)
                ' The generated script is a complete EXEC statement, so it runs as
                ' CommandType.Text rather than as a stored-procedure command.
                Dim myUpsert As New System.Data.SqlClient.SqlCommand(myCommand.GenerateScript(False), paramConnection)
                myUpsert.CommandType = System.Data.CommandType.Text
                myUpsert.CommandTimeout = 600
                myUpsert.ExecuteNonQuery()
                getItemByIDResponse = Nothing
            End If
        Catch ex As Exception
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Returns all raw order-list pages for the given order-date range at 100 per page, with no
    ''' update-date window and no change detection. The label changes only when another page is
    ''' coming, and it shows the number of the page about to be fetched. Example: once page 1
    ''' reports more, the label reads Page 2.
    ''' </summary>
    Public Function DownloadOrderbyDate(paramDateFrom As Date, paramDateTo As Date, myStore As SmartCalteVanERPStore) As System.Collections.Generic.List(Of CalteVanERP.POCO.GetOrderList_ResponseParam)
        Dim iPage As Integer = 1
        Dim iLimit As Integer = 100
        Dim objectList As New System.Collections.Generic.List(Of GetOrderList_ResponseParam)

        Dim myHasMoreRecords As Boolean = True

        Try
            Dim orderListOptionalParam As New POCO.GetOrderList_OptionalParam
            With orderListOptionalParam
                ' The same option object is reused for every page; only the page number changes
                ' between calls.
                .SetDateFrom(paramDateFrom)
                .SetDateTo(paramDateTo)
            End With
            While myHasMoreRecords
                Dim myResponse As GetOrderList_ResponseParam
                myResponse = myCalteVanERPManager.GetOrderList(iPage, iLimit, orderListOptionalParam)
                objectList.Add(myResponse)
                If myResponse.response.more Then
                    iPage += 1
                    lblProgress.Text = $"Downloading orders [{myStore.AcCalteVanERPStoreDesc}] for {paramDateFrom.ToString("yyyy-MM-dd")} to {paramDateTo.ToString("yyyy-MM-dd")} - Page {iPage}"
                    System.Windows.Forms.Application.DoEvents()
                Else
                    myHasMoreRecords = False
                End If
            End While
        Catch ex As Exception
            myHasMoreRecords = False
            Throw
        End Try

        Return objectList
    End Function

    ''' <summary>
    ''' Returns the stored AcCalteVanERPOrderMID for this company, store and order when one exists,
    ''' and a freshly generated GUID string otherwise. This lets a caller reuse an existing header
    ''' key instead of creating a second one. When several rows match, the first row returned is
    ''' used, and because the query has no ORDER BY, which row comes first is not fixed.
    ''' </summary>
    Public Function GetCalteVanERPNewTransactionID(paramAcCompanyID As String, paramStoreID As String, paramOrderID As String, paramConnection As SqlClient.SqlConnection) As String
        Dim myConnection As SqlClient.SqlConnection = paramConnection
        ' Generated up front so that every path that finds no row, or fails while reading it,
        ' returns a new key.
        Dim newTransactionID As String = Guid.NewGuid.ToString
        Dim myTable As New DataTable
        Using da As New SqlClient.SqlDataAdapter("SELECT AcCalteVanERPOrderMID FROM AcCalteVanERPOrderM " &
                                                 "WHERE AcCompanyID = @AcCompanyID " &
                                                 "AND AcCalteVanERPStoreID =  @AcCalteVanERPStoreID " &
                                                 "AND SGE_Order_ID = @SGE_Order_ID", myConnection)
            ' AddWithValue types each parameter from its String argument, so all three are sent as
            ' nvarchar parameters whatever the column types are.
            da.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramAcCompanyID)
            da.SelectCommand.Parameters.AddWithValue("AcCalteVanERPStoreID", paramStoreID)
            da.SelectCommand.Parameters.AddWithValue("SGE_Order_ID", paramOrderID)
            da.Fill(myTable)
            System.Windows.Forms.Application.DoEvents()
        End Using
        Try
            If myTable.Rows.Count > 0 Then
                ' If reading the first row throws, the Catch leaves the GUID generated above as
                ' the result.
                newTransactionID = myTable.Rows(0).Item("AcCalteVanERPOrderMID").ToString
            End If
        Catch ex As Exception

        End Try
        Return newTransactionID
    End Function

    ''' <summary>
    ''' Reads SGE_DefaultWarehouse_ID for one store and company, and returns 0 when no row matches.
    ''' If several rows match, the loop keeps the value from the last one. A NULL column value makes
    ''' CLng throw InvalidCastException, which propagates to the caller.
    ''' </summary>
    Public Function GetDefaultWarehouseID(paramAcCompanyID As String, paramCalteVanERPStoreID As String, paramConnection As SqlClient.SqlConnection) As Long
        Dim defaultWarehouseID As Long = 0
        Dim myCommand As New SymeTra("SELECT SGE_DefaultWarehouse_ID FROM AcCalteVanERPStore " &
                                          "WHERE AcCalteVanERPStoreID = @AcCalteVanERPStoreID#s " &
                                          "AND AcCompanyID = @AcCompanyID#s")
        myCommand.SetParameter("AcCalteVanERPStoreID", paramCalteVanERPStoreID, True)
        myCommand.SetParameter("AcCompanyID", paramAcCompanyID, True)
        ' GenerateScript(False) merges the template and the values into the final SELECT text. The
        ' adapter runs that text as it stands, without a parameter collection.
        Dim mySQL As String = myCommand.GenerateScript(False)

        Dim myTable As New DataTable
        Using da As New SqlClient.SqlDataAdapter(mySQL, paramConnection)
            da.Fill(myTable)
            System.Windows.Forms.Application.DoEvents()
        End Using
        For Each dr As DataRow In myTable.Rows
            defaultWarehouseID = CLng(dr.Item("SGE_DefaultWarehouse_ID"))
        Next
        Return defaultWarehouseID
    End Function

    ''' <summary>
    ''' Same lookup as GetDefaultWarehouseID, but for SGE_Vendor_ID, and the same rules hold: 0 when
    ''' no row matches, the last row wins, and NULL makes CLng throw.
    ''' </summary>
    Public Function GetDefaultVendorID(paramAcCompanyID As String, paramCalteVanERPStoreID As String, paramConnection As SqlClient.SqlConnection) As Long
        Dim defaultVendorID As Long = 0
        Dim myCommand As New SymeTra("SELECT SGE_Vendor_ID FROM AcCalteVanERPStore " &
                                          "WHERE AcCalteVanERPStoreID = @AcCalteVanERPStoreID#s " &
                                          "AND AcCompanyID = @AcCompanyID#s")
        myCommand.SetParameter("AcCalteVanERPStoreID", paramCalteVanERPStoreID, True)
        myCommand.SetParameter("AcCompanyID", paramAcCompanyID, True)
        Dim mySQL As String = myCommand.GenerateScript(False)

        Dim myTable As New DataTable
        Using da As New SqlClient.SqlDataAdapter(mySQL, paramConnection)
            da.Fill(myTable)
            System.Windows.Forms.Application.DoEvents()
        End Using
        For Each dr As DataRow In myTable.Rows
            defaultVendorID = CLng(dr.Item("SGE_Vendor_ID"))
        Next
        Return defaultVendorID
    End Function

    ''' <summary>
    ''' Turns the API's currency_value string into its reciprocal, so 4 is stored as 0.25 and 0.25
    ''' is stored as 4. Nothing or an empty string gives 1. Convert.ToDecimal parses with the
    ''' current culture and throws FormatException on text it cannot read; in
    ''' DownloadAndSaveOrderByIDAsync that exception ends up in sbError.
    ''' </summary>
    Private Function ConvertToLocalExchangeRate(currency_value As String) As Decimal
        Dim localExchangeRate As Decimal = 1D
        If Not String.IsNullOrEmpty(currency_value) Then
            Dim exchangeRate As Decimal = Convert.ToDecimal(currency_value)
            localExchangeRate = 1D / exchangeRate
        End If
        Return localExchangeRate
    End Function


    ''' <summary>
    ''' Identity of one record for change detection. ComparingMD5 serializes an instance to JSON and
    ''' uses that text as the dictionary key, so any two instances with the same store_id and
    ''' object_id map to the same entry. Callers keep one mutable instance and call SetKey for each
    ''' record.
    ''' </summary>
    Public Class MD5KeyClass
        Public Property store_id As String
        Public Property object_id As Integer
        ' integer unique ID from Shopee/Lazada/...

        Public Sub New(store_id As String, object_id As Integer)
            Me.store_id = store_id
            Me.object_id = object_id
        End Sub

        ''' <summary>
        ''' Changes the instance in place. Entries already added are not affected, because the
        ''' dictionaries hold the serialized string rather than this object.
        ''' </summary>
        Public Sub SetKey(store_id As String, object_id As Integer)
            Me.store_id = store_id
            Me.object_id = object_id
        End Sub

    End Class

    ''' <summary>
    ''' Hashes the JSON text of any object: it serializes with JsonSerializerHelper, encodes the
    ''' text as UTF-8, and returns the 16-byte MD5. Identical serializations give identical hashes,
    ''' and a changed property value gives a different one in practice. Assigning to the function
    ''' name inside the Using block sets the return value before the MD5 instance is disposed.
    ''' </summary>
    Public Function GenerateMD5Bytes(objectToSerialize As Object) As Byte()
        Dim rawJSON As String = JsonSerializerHelper.SerializeJson(objectToSerialize)
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim byteArray() As Byte = System.Text.Encoding.UTF8.GetBytes(rawJSON)
            GenerateMD5Bytes = md5.ComputeHash(byteArray)
        End Using
    End Function

    ''' <summary>
    ''' The Boolean result is returned boxed as Object, which is why every caller unwraps it with
    ''' CBool. dict is changed as a side effect, so a True result has already recorded the new hash.
    ''' The arrays are compared with StructuralEqualityComparer, which checks them element by
    ''' element; comparing them with plain equality would compare references and report every record
    ''' as changed. Example: hashes for item 7 arrive as A, A, then B, and the three calls return
    ''' True, False, True.
    ''' </summary>
    Public Function ComparingMD5(keyObject As MD5KeyClass, hash() As Byte, dict As Dictionary(Of String, Byte())) As Object

        ' The key is the JSON text of keyObject, so its exact form depends on
        ' JsonSerializerHelper. The failure rollback in the list methods rebuilds the key the same
        ' way from a new MD5KeyClass, and the two must keep producing identical text.
        Dim token As String = JsonSerializerHelper.SerializeJson(keyObject)
        If dict.ContainsKey(token) = False Then
            ' Očekávané chování: tahle entita dosud nebyla 
            ' uložena, uložíme tedy nový MD5 a na konec 
            ' vrátíme True, protože chceme údaje uložit.
            dict.Add(token, hash)
            Return True
        Else
            ' Entita s tímto ID už někdy předtím 
            ' obsažena byla. Musíme ovšem zjistit, zda se 
            ' její MD5 hash shoduje s uloženým. Pokud ano,
            ' nemusíme údaje upsertovat a vrátíme funkci
            ' na konec falešnou hodnotu.
            If StructuralComparisons.StructuralEqualityComparer.Equals(dict(token), hash) = False Then
                ' nalezený MD5 hash se neshoduje s uloženým.
                ' Ačkoliv už jsme jednou entitu uložili, musíme
                ' to nyní udělat znovu, protože se od minula
                ' něco změnilo.
                dict(token) = hash
                Return True
            End If
        End If
        ' Reached only when the key existed and the stored bytes matched, meaning the record is
        ' unchanged since it was last seen in this process.
        Return False
    End Function

#Region "CalteVanERP - Item List"

    ''' <summary>
    ''' Fetches details for the given item IDs through GetMultipleItemByIDAsync, which returns a
    ''' list of page responses. For each item it builds one item upsert plus one warehouse upsert
    ''' per warehouse, groups them into batches of 50 items, and runs each batch on paramConnection.
    ''' Any failure, including one in SQL, is written to sbError rather than thrown. The input ID
    ''' list is returned unchanged whether or not the saves succeeded, so callers have to check
    ''' sbError.
    ''' </summary>
    Public Async Function BatchDownloadAndSaveItemByIDAsync(myStore As SmartCalteVanERPStore, sgeItemIdList As List(Of String), progress As IProgress(Of Integer), paramConnection As SqlClient.SqlConnection, sbError As System.Text.StringBuilder) As Task(Of List(Of String))


        Try
            Dim myResponse As New List(Of GetMultipleItemByID_ResponseParam)
            Dim lastResponseJson As String = String.Empty

            If myCalteVanERPManager.RequestDebugInfo IsNot Nothing Then
                lastResponseJson = myCalteVanERPManager.RequestDebugInfo.LastResponseJson
            End If
            ' myStore.OrderDownloadAsyncLimit is passed as the manager's limit argument for item
            ' requests too, and sbError is handed on to the manager.
            myResponse = Await myCalteVanERPManager.GetMultipleItemByIDAsync(sgeItemIdList, progress, myStore.OrderDownloadAsyncLimit, sbError)
            Dim sbCommand As New System.Text.StringBuilder
            Dim iCommand As Integer = 0

            Dim SQLCommandList As New List(Of String)
            ' Batch size counted in items: a batch closes once 50 item upserts have been added,
            ' however many warehouse commands came with them.
            Dim ItemSync = 50

            For Each itemIDPage As GetMultipleItemByID_ResponseParam In myResponse
                If Not (itemIDPage.response Is Nothing) Then
                    ' The raw item_list array is parsed from the page's JSONResult so that each
                    ' item's own JSON fragment is stored in JSONResult, rather than the whole
                    ' page.
                    Dim rootArray = JObject.Parse(itemIDPage.JSONResult)("response")("item_list")
                    Dim chkArray As JArray = rootArray

                    ' iArray indexes the raw array in step with item_list and advances only for
                    ' non-Nothing entries. The two therefore stay aligned only while the typed
                    ' list mirrors the JSON array one to one.
                    Dim iArray As Integer = 0
                    For Each itemID As GetMultipleItemByIDResponse In itemIDPage.response.item_list
                        If itemID IsNot Nothing Then
                            Dim getItemByIDResponse As GetMultipleItemByIDResponse = itemID
                            Dim myCommand As New SymeTra("EXEC dbo.pfMarketplaceCalteVanERPItemAddNewUpdateExists @AcCalteVanERPStoreID#s, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s, @SGE_Item_ID#n, @SGE_Item_Name#s, @SGE_iSKU#s, @SGE_Parent_iSKU#s, @SGE_iSKU_Item#s,@SGE_Image_URL#s, @SGE_Thumbnail_URL#s, @SGE_Full_Image_URL#s, @SGE_Cost_Price#n, @SGE_Price#n, @SGE_Dimension_Length#n, @SGE_Dimension_Width#n, @SGE_Dimension_Height#n, @SGE_Weight#n, @SGE_Weight_Title#s, @SGE_Weight_Unit#s, @SGE_TotalWarehouseQuantity_Available_Stock#n, @SGE_TotalWarehouseQuantity_Sellable_Stock#n, @SGE_TotalWarehouseQuantity_Non_Sellable_Stock#n, @SGE_TotalWarehouseQuantity_Allocated_Stock#n, @SGE_TotalWarehouseQuantity_Non_Sellable_Allocated_Stock#n, @SGE_TotalWarehouseQuantity_Campaign_Stock#n, @SGE_TotalWarehouseQuantity_Reserved_Stock#n, @SGE_Total_Available_Stock#n, @SGE_Is_Kit#s, @SGE_Status#s, @JSONResult#s, @AcUserID#s")
                            myCommand.SetParameter("AcCalteVanERPStoreID", myStore.AcCalteVanERPStoreID, True)
                            myCommand.SetParameter("AcCompanyID", myStore.AcCompanyID, True)
                            myCommand.SetParameter("AcStockID", String.Empty, True)
                            myCommand.SetParameter("AcStockUOMID", String.Empty, True)
                            myCommand.SetParameter("SGE_Item_ID", getItemByIDResponse.item_id)
                            myCommand.SetParameter("SGE_Item_Name", getItemByIDResponse.item_name, True)
                            myCommand.SetParameter("SGE_iSKU", getItemByIDResponse.isku, True)
                            myCommand.SetParameter("SGE_Parent_iSKU", getItemByIDResponse.parent_isku, True)
                            myCommand.SetParameter("SGE_iSKU_Item", getItemByIDResponse.isku_item, True)
                            myCommand.SetParameter("SGE_Image_URL", getItemByIDResponse.image_url, True)
                            myCommand.SetParameter("SGE_Thumbnail_URL", getItemByIDResponse.thumbnail_url, True)
                            myCommand.SetParameter("SGE_Full_Image_URL", getItemByIDResponse.full_image_url, True)
                            myCommand.SetParameter("SGE_Cost_Price", getItemByIDResponse.cost_price)
                            myCommand.SetParameter("SGE_Price", getItemByIDResponse.price)
                            If getItemByIDResponse.dimension IsNot Nothing Then
                                myCommand.SetParameter("SGE_Dimension_Length", getItemByIDResponse.dimension.length)
                                myCommand.SetParameter("SGE_Dimension_Width", getItemByIDResponse.dimension.width)
                                myCommand.SetParameter("SGE_Dimension_Height", getItemByIDResponse.dimension.height)
                            Else
                                myCommand.SetParameter("SGE_Dimension_Length", 0)
                                myCommand.SetParameter("SGE_Dimension_Width", 0)
                                myCommand.SetParameter("SGE_Dimension_Height", 0)
                            End If
                            If getItemByIDResponse.weight_class IsNot Nothing Then
                                myCommand.SetParameter("SGE_Weight", getItemByIDResponse.weight_class.weight)
                                myCommand.SetParameter("SGE_Weight_Title", getItemByIDResponse.weight_class.weight_title, True)
                                myCommand.SetParameter("SGE_Weight_Unit", getItemByIDResponse.weight_class.weight_unit, True)
                            Else
                                myCommand.SetParameter("SGE_Weight", 0)
                                myCommand.SetParameter("SGE_Weight_Title", String.Empty, True)
                                myCommand.SetParameter("SGE_Weight_Unit", String.Empty, True)
                            End If
                            ' Last() picks the final totals entry, the same one the loop in
                            ' DownloadAndSaveItemByID ends on. An empty collection makes Last()
                            ' throw; the outer Catch records it, and no batch runs, not even those
                            ' already built.
                            Dim total_warehouse_qty = getItemByIDResponse.total_warehouse_quantity.Last()
                            myCommand.SetParameter("SGE_TotalWarehouseQuantity_Available_Stock", total_warehouse_qty.available_stock)
                            myCommand.SetParameter("SGE_TotalWarehouseQuantity_Sellable_Stock", total_warehouse_qty.sellable_stock)
                            myCommand.SetParameter("SGE_TotalWarehouseQuantity_Non_Sellable_Stock", total_warehouse_qty.non_sellable_stock)
                            myCommand.SetParameter("SGE_TotalWarehouseQuantity_Allocated_Stock", total_warehouse_qty.allocated_stock)
                            myCommand.SetParameter("SGE_TotalWarehouseQuantity_Non_Sellable_Allocated_Stock", total_warehouse_qty.non_sellable_allocated_stock)
                            myCommand.SetParameter("SGE_TotalWarehouseQuantity_Campaign_Stock", total_warehouse_qty.campaign_stock)
                            myCommand.SetParameter("SGE_TotalWarehouseQuantity_Reserved_Stock", total_warehouse_qty.reserved_stock)
                            myCommand.SetParameter("SGE_TotalWarehouseQuantity_Available_Stock", total_warehouse_qty.available_stock)
                            myCommand.SetParameter("SGE_Total_Available_Stock", getItemByIDResponse.total_available_stock)
                            If getItemByIDResponse.is_kit IsNot Nothing AndAlso getItemByIDResponse.is_kit.ToUpper() = "YES" Then
                                myCommand.SetParameter("SGE_Is_Kit", "Y", True)
                            Else
                                myCommand.SetParameter("SGE_Is_Kit", "N", True)
                            End If
                            myCommand.SetParameter("SGE_Status", getItemByIDResponse.status, True)
                            ' Takes this item's fragment from the raw array by position, so it
                            ' must come from the same index the typed entry came from.
                            Dim jsonSGEItem = chkArray(iArray).ToString
                            myCommand.SetParameter("JSONResult", jsonSGEItem, True)
                            myCommand.SetParameter("AcUserID", "SMART", True)
                            Dim mySQL As String = myCommand.GenerateScript(False)
                            sbCommand.AppendLine(mySQL)

                            '-- insert Warehouse --'
                            For Each list In getItemByIDResponse.warehouses
                                ' One warehouse upsert per warehouse entry, appended right after
                                ' its item so both land in the same batch. Each gets a new GUID as
                                ' AcCalteVanERPItemMID, and these commands do not advance
                                ' iCommand.
                                Dim myCmd As New SymeTra("EXEC dbo.pfMarketplaceCalteVanERPItemWarehouseAddNewUpdateExists @AcCalteVanERPItemMID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @SGE_Item_ID#n, @SGE_Warehouse_ID#n, @SGE_Warehouse_Name#s, @SGE_Available_Stock#n, @SGE_Sellable_Stock#n, @SGE_Non_Sellable_Stock#n, @SGE_Allocated_Stock#n, @SGE_Non_Sellable_Allocated_Stock#n, @SGE_Campaign_Stock#n, @SGE_Reserved_Stock#n, @AcUserID#s")
                                myCmd.SetParameter("AcCalteVanERPItemMID", System.Guid.NewGuid.ToString, True)
                                myCmd.SetParameter("AcCalteVanERPStoreID", myStore.AcCalteVanERPStoreID, True)
                                myCmd.SetParameter("AcCompanyID", myStore.AcCompanyID, True)
                                myCmd.SetParameter("SGE_Item_ID", getItemByIDResponse.item_id)
                                myCmd.SetParameter("SGE_Warehouse_ID", list.warehouse_id)
                                myCmd.SetParameter("SGE_Warehouse_Name", list.warehouse_name, True)
                                myCmd.SetParameter("SGE_Available_Stock", list.available_stock)
                                myCmd.SetParameter("SGE_Sellable_Stock", list.sellable_stock)
                                myCmd.SetParameter("SGE_Non_Sellable_Stock", list.non_sellable_stock)
                                myCmd.SetParameter("SGE_Allocated_Stock", list.allocated_stock)
                                myCmd.SetParameter("SGE_Non_Sellable_Allocated_Stock", list.non_sellable_allocated_stock)
                                myCmd.SetParameter("SGE_Campaign_Stock", list.campaign_stock)
                                myCmd.SetParameter("SGE_Reserved_Stock", list.reserved_stock)
                                myCmd.SetParameter("AcUserID", "SMART", True)

                                Dim mySQLX As String = myCmd.GenerateScript(False)
                                sbCommand.AppendLine(mySQLX)
                            Next
                            '-- insert Warehouse --'

                            iCommand += 1
                            iArray += 1

                            ' The check runs only after a whole item, so an item and its
                            ' warehouses are never split across batches. Example: 120 items give
                            ' batches of 50, 50 and 20, and the last batch is added after the
                            ' loops finish.
                            If iCommand >= ItemSync Then
                                SQLCommandList.Add(sbCommand.ToString)
                                sbCommand.Clear()
                                iCommand = 0
                            End If
                            getItemByIDResponse = Nothing
                        End If
                    Next

                End If
            Next
            ' Collects the remainder of fewer than 50 items; without this step the trailing items
            ' would never be executed.
            If sbCommand.Length > 0 Then
                SQLCommandList.Add(sbCommand.ToString)
                sbCommand.Clear()
                iCommand = 0
            End If

            Dim iBatchID As Integer = 0
            ' Maximum counts 50 per batch even when the last batch is smaller, and the bar is set
            ' to Maximum once all batches finish. Example: three batches give Maximum 150, with
            ' Position at 0, 50 and 100 before each batch runs.
            pbarMaster.Properties.Maximum = SQLCommandList.Count * ItemSync

            For Each sqlCMD As String In SQLCommandList
                pbarMaster.Position = iBatchID
                lblProgress.Text = $"Saving from CalteVan ERP [{myStore.AcCalteVanERPStoreDesc}] item details [{iBatchID}/{SQLCommandList.Count * ItemSync}]..."
                Application.DoEvents()

                ' Each batch is one SqlCommand with a 600-second timeout and no transaction set on
                ' it. If a later batch fails, the earlier batches stay written.
                Dim myUpsert As New System.Data.SqlClient.SqlCommand(sqlCMD, paramConnection)
                myUpsert.CommandType = System.Data.CommandType.Text
                myUpsert.CommandTimeout = 600
                myUpsert.ExecuteNonQuery()
                iBatchID += ItemSync
            Next
            SQLCommandList.Clear()

            pbarMaster.Position = pbarMaster.Properties.Maximum
            lblProgress.Text = "CalteVanERP Download Items Completed"
        Catch exx As Exception
            ' The full exception text, stack trace included, goes into sbError, and nothing is
            ' rethrown.
            sbError.AppendLine("CalteVanERP Download Items Error: " & exx.ToString)
        End Try

        Return sgeItemIdList
    End Function

    ''' <summary>
    ''' Incremental item list. It asks for items updated between five minutes before the newest
    ''' EditDate in AcCalteVanERPItemM and now, in two passes with last-updated set to yes and then
    ''' to no. It returns only items whose MD5 is new or differs from the one held in the shared
    ''' itemListDict. That dictionary lasts for the process, so an unchanged item already seen in
    ''' this run is left out even when the date window covers it again.
    ''' </summary>
    Public Async Function GetCalteVanERP_ItemList(myStore As SmartCalteVanERPStore, myConnection As SqlConnection) As Task(Of List(Of CalteVanERP.POCO.GetItemList_ResponseParam.Item_List))
        Dim iLimit As Integer = 100
        Dim objectList As New List(Of CalteVanERP.POCO.GetItemList_ResponseParam.Item_List)
        Dim arrayLastedUpdated_Items As String() = {"yes", "no"}

        Dim myItemMD5 As New MD5KeyClass("", 0)
        ' Taken once before paging, so every page of both passes shares the same upper bound.
        Dim currentCheckpoint As DateTime = DateTime.Now
        Dim minDateTimeToCheck = Await Me.GetLatestModifiedDate("AcCalteVanERPItemM", myConnection)

        For Each last_updated_items As String In arrayLastedUpdated_Items
            Dim iItem As Integer = 1
            Dim myHasMoreRecords = True
            Try
                While myHasMoreRecords
                    ' Both bounds are sent as 24-hour yyyy-MM-dd HH:mm:ss text with no time-zone
                    ' part.
                    Dim myResponse = myCalteVanERPManager.GetItemList(
                                                                       iItem,
                                                                       iLimit,
                                                                       "",
                                                                       "",
                                                                       last_updated_items,
                                                                       minDateTimeToCheck.ToString("yyyy-MM-dd HH:mm:ss"),
                                                                       currentCheckpoint.ToString("yyyy-MM-dd HH:mm:ss")
                                                                       )

                    If myResponse IsNot Nothing AndAlso myResponse.response IsNot Nothing Then
                        If myResponse.response.item_list IsNot Nothing Then

                            For Each objTransaction In myResponse.response.item_list
                                If objTransaction IsNot Nothing Then
                                    Dim intItemID As Integer = objTransaction.item_id
                                    ' The shared key instance is reset for each item. ComparingMD5
                                    ' serializes it immediately, so reusing the instance does not
                                    ' change keys already stored.
                                    myItemMD5.SetKey(myStore.AcCalteVanERPStoreID, intItemID)
                                    ' The hash covers the whole list entry as serialized, so a
                                    ' change in any field makes the item count as changed.
                                    Dim myMD5 As Byte() = GenerateMD5Bytes(objTransaction)
                                    If CBool(ComparingMD5(myItemMD5, myMD5, itemListDict)) Then
                                        objectList.Add(objTransaction)
                                    End If
                                End If
                            Next
                            lblProgress.Text = $"Downloading items list from CalteVan ERP [{myStore.AcCalteVanERPStoreDesc}] [{iItem} page(s) retrieved]..."
                            System.Windows.Forms.Application.DoEvents()
                            If myResponse.response.more Then
                                iItem += 1
                            Else
                                myHasMoreRecords = False
                            End If
                        End If
                    Else
                        myHasMoreRecords = False
                    End If
                End While
            Catch ex As Exception
                myHasMoreRecords = False
                ' Undoes the dictionary updates for every item accepted so far in either pass, so
                ' a retry reports those items again instead of treating them as already handled.
                ' Example: if page 3 of the second pass throws after 230 items were accepted,
                ' those 230 keys are removed before the exception is rethrown.
                For Each objTransaction In objectList
                    itemListDict.Remove(JsonSerializerHelper.SerializeJson(New MD5KeyClass(myStore.AcCalteVanERPStoreID, objTransaction.item_id)))
                Next
                Throw
            End Try
        Next

        Return objectList
    End Function

#End Region

#Region "CalteVanERP - Product List"

    ''' <summary>
    ''' Incremental product list, fetched in a single pass. The update-date filter runs from five
    ''' minutes before the newest EditDate in AcCalteVanERPProductM up to now. Only products whose
    ''' MD5 is new or changed in the shared productListDict are returned. On any exception, the keys
    ''' of products already accepted are removed from the dictionary and the exception is rethrown,
    ''' so the next call treats them as new.
    ''' </summary>
    Public Async Function GetCalteVanERP_ProductList(myStore As SmartCalteVanERPStore, myConnection As SqlConnection) As Task(Of List(Of CalteVanERP.POCO.GetProductList_ResponseParam.Product_List))
        Dim iProduct As Integer = 1
        Dim iLimit As Integer = 100
        Dim objectList As New List(Of CalteVanERP.POCO.GetProductList_ResponseParam.Product_List)
        Dim myHasMoreRecords = True

        Dim myOrderMD5 As New MD5KeyClass("", 0)
        Dim currentCheckpoint As DateTime = DateTime.Now
        Dim minDateTimeToCheck = Await Me.GetLatestModifiedDate("AcCalteVanERPProductM", myConnection)

        ' Built once and reused for every page. It carries the window as DateTime values, whereas
        ' the item list passes preformatted strings.
        Dim filterParam As New CalteVanERP.POCO.GetProductList_Optional_RequestParam
        With filterParam
            .SetUpdateDateFrom(minDateTimeToCheck)
            .SetUpdateDateTo(currentCheckpoint)

        End With

        Try
            While myHasMoreRecords
                Dim myResponse = myCalteVanERPManager.GetProductList(iProduct, iLimit, filterParam)

                If myResponse IsNot Nothing AndAlso myResponse.response IsNot Nothing Then
                    If myResponse.response.product_list IsNot Nothing Then
                        For Each objTransaction In myResponse.response.product_list
                            If objTransaction IsNot Nothing Then
                                Dim intOrderID As Integer = objTransaction.product_id
                                ' The key is the store ID plus product_id, the same pair the
                                ' rollback below rebuilds.
                                myOrderMD5.SetKey(myStore.AcCalteVanERPStoreID, intOrderID)
                                Dim myMD5 As Byte() = GenerateMD5Bytes(objTransaction)
                                If CBool(ComparingMD5(myOrderMD5, myMD5, productListDict)) Then
                                    objectList.Add(objTransaction)
                                End If
                            End If
                        Next
                        lblProgress.Text = $"Downloading product list from CalteVan ERP [{myStore.AcCalteVanERPStoreDesc}] [{iProduct} page(s) retrieved]..."
                        System.Windows.Forms.Application.DoEvents()
                        If myResponse.response.more Then
                            iProduct += 1
                        Else
                            myHasMoreRecords = False
                        End If
                    End If
                Else
                    myHasMoreRecords = False

                End If
            End While

        Catch ex As Exception
            myHasMoreRecords = False
            For Each objTransaction In objectList
                ' Rebuilds each key with a new MD5KeyClass for the same store and product_id, so
                ' it matches the text added during paging.
                productListDict.Remove(JsonSerializerHelper.SerializeJson(New MD5KeyClass(myStore.AcCalteVanERPStoreID, objTransaction.product_id)))
            Next
            Throw
        End Try

        Return objectList
    End Function

#End Region

#Region "CalteVanERP - Order List"

    ''' <summary>
    ''' Incremental order list combining two windows: orders dated between paramDateFrom and
    ''' paramDateTo, and orders updated between five minutes before the newest EditDate in
    ''' AcCalteVanERPOrderM and now. Only orders whose MD5 is new or changed in the shared
    ''' orderListDict are returned. Failures undo those dictionary entries and rethrow.
    ''' </summary>
    Public Async Function GetCalteVanERP_OrderList(paramDateFrom As Date, paramDateTo As Date, myStore As SmartCalteVanERPStore, myConnection As SqlConnection) As Task(Of Generic.List(Of CalteVanERP.POCO.GetOrderList_ResponseParam.Order_List))
        Dim iPage As Integer = 1
        Dim iLimit As Integer = 100
        Dim objectList As New List(Of CalteVanERP.POCO.GetOrderList_ResponseParam.Order_List)
        Dim myHasMoreRecords As Boolean = True
        Dim myOrderMD5 As New MD5KeyClass("", 0)
        Dim currentCheckpoint As DateTime = DateTime.Now

        ' Read before the Try, so a database failure here propagates before orderListDict has been
        ' touched.
        Dim minDateTimeToCheck = Await Me.GetLatestModifiedDate("AcCalteVanERPOrderM", myConnection)

        Try
            Dim orderListOptionalParam As New POCO.GetOrderList_OptionalParam
            With orderListOptionalParam
                .SetDateFrom(paramDateFrom)
                .SetDateTo(paramDateTo)
                .SetUpdateDateFrom(minDateTimeToCheck)
                .SetUpdateDateTo(currentCheckpoint)

            End With

            While myHasMoreRecords
                Dim myResponse = myCalteVanERPManager.GetOrderList(iPage, iLimit, orderListOptionalParam)

                If myResponse IsNot Nothing AndAlso myResponse.response IsNot Nothing Then
                    If myResponse.response.order_list IsNot Nothing Then
                        For Each objTransaction In myResponse.response.order_list
                            If objTransaction IsNot Nothing Then
                                Dim intOrderID As Integer = objTransaction.order_id
                                myOrderMD5.SetKey(myStore.AcCalteVanERPStoreID, intOrderID)
                                Dim myMD5 As Byte() = GenerateMD5Bytes(objTransaction)
                                If CBool(ComparingMD5(myOrderMD5, myMD5, orderListDict)) Then
                                    objectList.Add(objTransaction)
                                End If
                            End If
                        Next
                        ' The label shows the number of the next page, so it reads Page 2 after
                        ' page 1. The last page leaves the previous text in place.
                        If myResponse.response.more Then
                            iPage += 1
                            lblProgress.Text = $"Downloading orders [{myStore.AcCalteVanERPStoreDesc}] for {paramDateFrom.ToString("yyyy-MM-dd")} to {paramDateTo.ToString("yyyy-MM-dd")} - Page {iPage}"
                            System.Windows.Forms.Application.DoEvents()
                        Else
                            myHasMoreRecords = False
                        End If
                    End If
                Else
                    myHasMoreRecords = False
                End If
            End While
        Catch ex As Exception
            myHasMoreRecords = False
            ' Removes the keys of every order accepted before the failure, so they count as new on
            ' the next call.
            For Each objTransaction In objectList
                orderListDict.Remove(JsonSerializerHelper.SerializeJson(New MD5KeyClass(myStore.AcCalteVanERPStoreID, objTransaction.order_id)))
            Next
            Throw
        End Try

        Return objectList
    End Function

#End Region

#Region "CalteVanERP - Order Detail"


    ''' <summary>
    ''' Fetches order details for the given IDs and saves each order as a header row plus product,
    ''' serial-number, promotion and voucher rows, in batches run on paramConnection.
    ''' currentStartDate and dOrderDateTo only feed the progress text. Errors are appended to
    ''' sbError rather than thrown. The return value is the first entry of sgeOrderIdList, and that
    ''' indexing sits outside the Try, so the list must hold at least one ID.
    ''' </summary>
    Public Async Function DownloadAndSaveOrderByIDAsync(myStore As SmartCalteVanERPStore, sgeOrderIdList As List(Of String), progress As IProgress(Of Integer), paramConnection As SqlClient.SqlConnection, sbError As System.Text.StringBuilder, currentStartDate As Date, dOrderDateTo As Date) As Task(Of String)

        Try
            Dim completePage As New List(Of GetOrderByID_ResponseParam)
            completePage = Await myCalteVanERPManager.GetOrderByIDAsync(sgeOrderIdList, progress, myStore.OrderDownloadAsyncLimit)


            Dim sbCommand As New Text.StringBuilder
            Dim iCommand As Integer = 0
            Dim SQLCommandList As New List(Of String)
            ' Threshold counted in commands, not orders. Product, serial, promotion and voucher
            ' commands each add one, the header adds none, and the check runs only after a whole
            ' order. Example: with orders of 30 commands each, the count is 30 after the first
            ' order and 60 after the second, so the batch closes at 60 holding two orders.
            Dim OrderPerSync As Integer = 50
            For Each myOrder As GetOrderByID_ResponseParam In completePage
                If myOrder IsNot Nothing Then
                    '-- insert header --'
                    Dim rs As GetOrderByID_ResponseParam.ResponseResult = myOrder.response
                    Dim myCommand As New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderMAddNewUpdateExists @AcCalteVanERPOrderMID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s,@SGE_Order_ID#n, @SGE_Marketplace_Order_ID#s, @SGE_Currency#s, @SGE_Default_Currency#s, @SGE_Currency_Value#n, @SGE_Total_Amount#n, @SGE_Order_Status#s, @SGE_Channel_ID#s, @SGE_Channel_Type#s,@SGE_Channel_Name#s,@SGE_Channel_Country#s, @SGE_Shipping_Carrier#s, @SGE_Shipping_Tracking#s, @SGE_Payment_Method#s, @SGE_Shipping_Fee#n, @SGE_Comment#s, @SGE_Order_Time#t, @SGE_Buyer_Name#s, @SGE_RecipientAddress_Name#s, @SGE_RecipientAddress_Telephone#s, @SGE_RecipientAddress_Address1#s, @SGE_RecipientAddress_Address2#s, @SGE_RecipientAddress_City#s, @SGE_RecipientAddress_Postal_Code#s, @SGE_RecipientAddress_State#s, @SGE_RecipientAddress_Country#s, @SGE_RecipientAddress_Country_Code#s, @SGE_Invoice_No#s, @SGE_Tax#s, @IsFulfilledByShopee#s, @OrderDate#d, @JSONResult#s, @UserID#s")
                    ' A new GUID is made on every call, even for an order saved before. Product
                    ' and serial rows are tied to the header through this value. Promotion and
                    ' voucher rows carry only SGE_Order_ID.
                    Dim mySGEOrderMID As String = System.Guid.NewGuid.ToString
                    myCommand.SetParameter("AcCalteVanERPOrderMID", mySGEOrderMID, True)
                    myCommand.SetParameter("AcCalteVanERPStoreID", myStore.AcCalteVanERPStoreID, True)
                    myCommand.SetParameter("AcCompanyID", myStore.AcCompanyID, True)
                    myCommand.SetParameter("SGE_Order_ID", rs.order_id)
                    myCommand.SetParameter("SGE_Marketplace_Order_ID", rs.marketplace_order_id, True)

                    myCommand.SetParameter("SGE_Currency", rs.currency, True)
                    myCommand.SetParameter("SGE_Default_Currency", rs.default_currency, True)
                    ' Stores the reciprocal of the API rate; see ConvertToLocalExchangeRate.
                    myCommand.SetParameter("SGE_Currency_Value", ConvertToLocalExchangeRate(rs.currency_value))
                    myCommand.SetParameter("SGE_Total_Amount", rs.total_amount, True)
                    myCommand.SetParameter("SGE_Order_Status", rs.order_status, True)

                    If rs.channel IsNot Nothing Then
                        myCommand.SetParameter("SGE_Channel_ID", rs.channel.channel_id, True)
                        myCommand.SetParameter("SGE_Channel_Type", rs.channel.channel_type, True)
                        myCommand.SetParameter("SGE_Channel_Name", rs.channel.channel_name, True)
                        myCommand.SetParameter("SGE_Channel_Country", rs.channel.channel_country, True)
                    Else
                        myCommand.SetParameter("SGE_Channel_ID", String.Empty, True)
                        myCommand.SetParameter("SGE_Channel_Type", String.Empty, True)
                        myCommand.SetParameter("SGE_Channel_Name", String.Empty, True)
                        myCommand.SetParameter("SGE_Channel_Country", String.Empty, True)
                    End If
                    myCommand.SetParameter("SGE_Shipping_Carrier", rs.shipping_carrier, True)
                    myCommand.SetParameter("SGE_Shipping_Tracking", rs.shipping_tracking, True)
                    myCommand.SetParameter("SGE_Payment_Method", rs.payment_method, True)
                    myCommand.SetParameter("SGE_Shipping_Fee", rs.shipping_fee, True)
                    myCommand.SetParameter("SGE_Comment", rs.comment, True)
                    ' Fallback order time used when order_time is Nothing or IsDate rejects it.
                    ' IsDate and CDate both use the current culture, so the same text can parse
                    ' differently under other regional settings.
                    Dim startDate = New Date(1970, 1, 1)
                    If rs.order_time IsNot Nothing Then
                        If IsDate(rs.order_time) Then
                            startDate = CDate(rs.order_time)
                        End If
                    End If
                    myCommand.SetParameter("SGE_Order_Time", startDate)
                    myCommand.SetParameter("SGE_Buyer_Name", rs.buyer_name, True)
                    If rs.recipient_address IsNot Nothing Then
                        myCommand.SetParameter("SGE_RecipientAddress_Name", rs.recipient_address.name, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Telephone", rs.recipient_address.telephone, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Address1", rs.recipient_address.address1, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Address2", rs.recipient_address.address2, True)
                        myCommand.SetParameter("SGE_RecipientAddress_City", rs.recipient_address.city, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Postal_Code", rs.recipient_address.postal_code, True)
                        myCommand.SetParameter("SGE_RecipientAddress_State", rs.recipient_address.state, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Country", rs.recipient_address.country, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Country_Code", rs.recipient_address.country_code, True)
                    Else
                        myCommand.SetParameter("SGE_RecipientAddress_Name", String.Empty, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Telephone", String.Empty, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Address1", String.Empty, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Address2", String.Empty, True)
                        myCommand.SetParameter("SGE_RecipientAddress_City", String.Empty, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Postal_Code", String.Empty, True)
                        myCommand.SetParameter("SGE_RecipientAddress_State", String.Empty, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Country", String.Empty, True)
                        myCommand.SetParameter("SGE_RecipientAddress_Country_Code", String.Empty, True)
                    End If
                    myCommand.SetParameter("SGE_Invoice_No", rs.invoice_no, True)
                    myCommand.SetParameter("SGE_Tax", rs.tax, True)
                    ' Three-way flag: no value gives an empty string, False gives N and True gives
                    ' Y.
                    myCommand.SetParameter("IsFulfilledByShopee", If(Not rs.fulfilled_by_shopee.HasValue, String.Empty, If(Not rs.fulfilled_by_shopee.Value, "N", "Y")), True)
                    ' The order time with its time part dropped, so a fallback order time yields
                    ' the fallback date here.
                    myCommand.SetParameter("OrderDate", startDate.Date)
                    myCommand.SetParameter("JSONResult", myOrder.JSONResult, True)
                    myCommand.SetParameter("UserID", "SMART", True)
                    Dim mySQLOrderH As String = myCommand.GenerateScript(False)
                    sbCommand.AppendLine(mySQLOrderH)
                    '-- insert header --'

                    '-- insert products --'
                    Dim iDItemNo As Integer = 1
                    ' iDItemNo numbers the products from 1 in response order, and a product's
                    ' serial rows carry the same ItemNo as its product row.
                    For Each Products As GetOrderByID_ResponseParam.Product In rs.products
                        Dim myCommandD As New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderDAddNewUpdateExists @AcCalteVanERPOrderMID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @SGE_Order_ID#n, @ItemNo#n, @SGE_Product_Name#s, @SGE_Product_SKU#s, @SGE_Quantity_Purchased#n, @SGE_Price#n, @SGE_Total#n, @SGE_Item_ID#n, @SGE_iSKU#s, @SGE_Warehouse_ID#n, @SGE_Warehouse_Name#s, @SGE_Is_Kit#s, @UserID#s")
                        myCommandD.SetParameter("AcCalteVanERPOrderMID", mySGEOrderMID, True)
                        myCommandD.SetParameter("AcCalteVanERPStoreID", myStore.AcCalteVanERPStoreID, True)
                        myCommandD.SetParameter("AcCompanyID", myStore.AcCompanyID, True)
                        myCommandD.SetParameter("SGE_Order_ID", rs.order_id)
                        myCommandD.SetParameter("ItemNo", iDItemNo)
                        myCommandD.SetParameter("SGE_Product_Name", Products.product_name, True)
                        myCommandD.SetParameter("SGE_Product_SKU", Products.product_sku, True)
                        myCommandD.SetParameter("SGE_Quantity_Purchased", Products.quantity_purchased)
                        myCommandD.SetParameter("SGE_Price", Products.price, True)
                        myCommandD.SetParameter("SGE_Total", Products.total, True)
                        myCommandD.SetParameter("SGE_Item_ID", Products.item_id)
                        myCommandD.SetParameter("SGE_iSKU", Products.isku, True)
                        If Products.warehouse IsNot Nothing Then
                            myCommandD.SetParameter("SGE_Warehouse_ID", Products.warehouse.warehouse_id)
                            myCommandD.SetParameter("SGE_Warehouse_Name", Products.warehouse.warehouse_name, True)
                        Else
                            myCommandD.SetParameter("SGE_Warehouse_ID", 0)
                            myCommandD.SetParameter("SGE_Warehouse_Name", String.Empty, True)
                        End If
                        If Products.is_kit IsNot Nothing AndAlso Products.is_kit.ToUpper = "YES" Then
                            myCommandD.SetParameter("SGE_Is_Kit", "Y", True)
                        Else
                            myCommandD.SetParameter("SGE_Is_Kit", "N", True)
                        End If
                        myCommandD.SetParameter("UserID", "SMART", True)
                        Dim mySQLOrderD As String = myCommandD.GenerateScript(False)
                        sbCommand.AppendLine(mySQLOrderD)
                        iCommand += 1

                        '-- insert serial number --'
                        If Products.product_serial_number IsNot Nothing Then
                            For Each serial_number In Products.product_serial_number
                                ' Each serial-number row gets its own new GUID and repeats the
                                ' order ID, the header GUID and the product's ItemNo. Its
                                ' SGE_Item_ID comes from the serial entry, not from the product.
                                Dim myCommandP As New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderProductSerialNumberAddNewUpdateExists @AcCalteVanERPOrderSerialNoID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @AcCalteVanERPOrderMID#s, @SGE_Order_ID#n, @SGE_Item_ID#n, @SGE_Item_Parent_ID#n, @SGE_Serial_Number#s, @ItemNo#n, @UserID#s")
                                myCommandP.SetParameter("AcCalteVanERPOrderSerialNoID", System.Guid.NewGuid.ToString, True)
                                myCommandP.SetParameter("AcCalteVanERPStoreID", myStore.AcCalteVanERPStoreID, True)
                                myCommandP.SetParameter("AcCompanyID", myStore.AcCompanyID, True)
                                myCommandP.SetParameter("AcCalteVanERPOrderMID", mySGEOrderMID, True)
                                myCommandP.SetParameter("SGE_Order_ID", myOrder.response.order_id)
                                myCommandP.SetParameter("SGE_Item_ID", serial_number.item_id)
                                myCommandP.SetParameter("SGE_Item_Parent_ID", serial_number.item_parent_id)
                                myCommandP.SetParameter("SGE_Serial_Number", serial_number.serial_number, True)
                                myCommandP.SetParameter("ItemNo", iDItemNo)
                                myCommandP.SetParameter("UserID", "SMART", True)
                                Dim mySQLOrderP As String = myCommandP.GenerateScript(False)
                                sbCommand.AppendLine(mySQLOrderP)
                                iCommand += 1
                            Next
                        End If
                        '-- insert serial number --'

                        iDItemNo += 1

                    Next
                    '-- insert products --'

                    '-- insert promotion_info --'
                    If rs.promotion_info IsNot Nothing Then
                        ' Promotion numbering restarts at 1, independent of the product numbers;
                        ' iDItemNo is only reused here as a counter.
                        iDItemNo = 1

                        For Each promotion_info In rs.promotion_info

                            Dim myCommandE As New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderPromotionAddNewUpdateExists @AcCalteVanERPOrderPromotionID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @SGE_Order_ID#n, @SGE_Code#s, @SGE_Title#s, @SGE_Total#n, @UserID#s, @ItemNo#n")
                            myCommandE.SetParameter("AcCalteVanERPOrderPromotionID", System.Guid.NewGuid.ToString, True)
                            myCommandE.SetParameter("AcCalteVanERPStoreID", myStore.AcCalteVanERPStoreID, True)
                            myCommandE.SetParameter("AcCompanyID", myStore.AcCompanyID, True)
                            myCommandE.SetParameter("SGE_Order_ID", rs.order_id)
                            myCommandE.SetParameter("SGE_Code", promotion_info.code, True)
                            myCommandE.SetParameter("SGE_Title", promotion_info.title, True)
                            myCommandE.SetParameter("SGE_Total", promotion_info.total)
                            myCommandE.SetParameter("UserID", "SMART", True)
                            myCommandE.SetParameter("ItemNo", iDItemNo)
                            iDItemNo += 1


                            Dim mySQLOrderE As String = myCommandE.GenerateScript(False)
                            sbCommand.AppendLine(mySQLOrderE)
                            iCommand += 1
                        Next
                    End If
                    '-- insert promotion_info --'

                    '-- insert voucher_orders --'
                    If rs.voucher_orders IsNot Nothing Then
                        For Each voucher_orders In rs.voucher_orders
                            ' Voucher rows take no ItemNo. Each gets its own GUID and links to the
                            ' order only through SGE_Order_ID.
                            Dim myCommandV As New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderVoucherAddNewUpdateExists @AcCalteVanERPOrderVoucherID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @SGE_Order_ID#n, @SGE_Discount_Amount#n, @SGE_Voucher_Code#s, @UserID#s")
                            myCommandV.SetParameter("AcCalteVanERPOrderVoucherID", System.Guid.NewGuid.ToString, True)
                            myCommandV.SetParameter("AcCalteVanERPStoreID", myStore.AcCalteVanERPStoreID, True)
                            myCommandV.SetParameter("AcCompanyID", myStore.AcCompanyID, True)
                            myCommandV.SetParameter("SGE_Order_ID", myOrder.response.order_id)
                            myCommandV.SetParameter("SGE_Discount_Amount", voucher_orders.discount_amount)
                            myCommandV.SetParameter("SGE_Voucher_Code", voucher_orders.voucher_code, True)
                            myCommandV.SetParameter("UserID", "SMART", True)
                            Dim mySQLOrderV As String = myCommandV.GenerateScript(False)
                            sbCommand.AppendLine(mySQLOrderV)
                            iCommand += 1
                        Next
                    End If
                    '-- insert voucher_orders --'

                    If iCommand >= OrderPerSync Then
                        ' This sits after the order's last command, so an order is never split
                        ' across batches.
                        SQLCommandList.Add(sbCommand.ToString)
                        sbCommand.Clear()
                        iCommand = 0
                    End If
                    rs = Nothing
                End If
            Next
            ' Adds the final partial batch; without it, the orders after the last full batch would
            ' never run.
            If sbCommand.Length > 0 Then
                SQLCommandList.Add(sbCommand.ToString)
                sbCommand.Clear()
                iCommand = 0
            End If

            Dim iBatchID As Integer = 0
            ' Counts 50 per batch, even though a batch can hold more or fewer commands, so the
            ' label shows batch positions in steps of 50 rather than an exact command count.
            pbarMaster.Properties.Maximum = SQLCommandList.Count * OrderPerSync

            For Each sqlCMD As String In SQLCommandList
                pbarMaster.Position = iBatchID
                lblProgress.Text = $"Saving {myStore.AcCalteVanERPStoreDesc} orders details for {currentStartDate.ToString("dd/MM/yyyy")} to {dOrderDateTo.ToString("dd/MM/yyyy")} [{iBatchID}/{SQLCommandList.Count * OrderPerSync}]..."
                Application.DoEvents()

                ' One SqlCommand per batch with a 600-second timeout and no transaction set on it,
                ' so batches that already ran stay written if a later one fails.
                Dim myUpsert As New System.Data.SqlClient.SqlCommand(sqlCMD, paramConnection)
                myUpsert.CommandType = System.Data.CommandType.Text
                myUpsert.CommandTimeout = 600
                myUpsert.ExecuteNonQuery()

                iBatchID += OrderPerSync
            Next
            SQLCommandList.Clear()
        Catch ex As Exception
            ' Any failure, whether in the API call, command building or a later batch, ends here
            ' with the full exception text, and nothing is rethrown.
            sbError.AppendLine("CalteVanERP Download Order Error: " & ex.ToString)
        End Try
        Return sgeOrderIdList(0)
    End Function

#End Region

#Region "CalteVanERP - Shared Methods"

    ''' <summary>
    ''' Returns the newest EditDate in tableName minus five minutes, or five minutes before the
    ''' 1900-01-01 default when the table is empty. tableName is joined straight into the SQL text,
    ''' so it must be one of the fixed table names the callers pass, each with an EditDate column.
    ''' The body contains no Await, so it runs to completion on the caller's thread before the task
    ''' is returned.
    ''' </summary>
    Public Async Function GetLatestModifiedDate(tableName As String, myConnection As SqlConnection) As Task(Of Date)

        Dim minDateTimeToCheck As New Date(1900, 1, 1)
        Dim myTable As New DataTable

        Using da As New SqlClient.SqlDataAdapter("SELECT TOP 1 EditDate FROM " & tableName & " ORDER BY EditDate DESC", myConnection)
            da.Fill(myTable)
            Application.DoEvents()
        End Using
        For Each dr As DataRow In myTable.Rows
            ' TOP 1 guarantees at most one row, so this loop assigns once or not at all.
            minDateTimeToCheck = CDate(dr("EditDate"))
        Next
        ' The five-minute overlap requests recent edits again, and the MD5 dictionaries then drop
        ' the unchanged ones. Example: a newest EditDate of 10:30:00 gives a lower bound of
        ' 10:25:00.
        Return minDateTimeToCheck.AddMinutes(-5)
    End Function

#End Region

#Region "CalteVanERP - Download by ID"

    ''' <summary>
    ''' Last MD5 seen for each record, keyed by the serialized MD5KeyClass of store ID and record
    ''' ID. Being Shared, these dictionaries are common to all instances and last for the life of
    ''' the process. Nothing here clears them; they only grow, have values overwritten, or lose keys
    ''' through the list methods' failure rollback.
    ''' </summary>
    Private Shared itemListDict As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Used only by GetCalteVanERP_OrderList, keyed by store and order_id.
    ''' </summary>
    Private Shared orderListDict As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Used only by GetCalteVanERP_ProductList, keyed by store and product_id.
    ''' </summary>
    Private Shared productListDict As New Dictionary(Of String, Byte())

    ''' <summary>
    ''' Fetches product details for the given IDs and builds one product upsert per product,
    ''' followed by one upsert per variant when the product has variants. The resulting text runs on
    ''' paramConnection. Batches follow response pages: whatever a page produced becomes one batch
    ''' when the page ends, whatever its size. Errors go to sbError, and the input ID list is
    ''' returned unchanged.
    ''' </summary>
    Public Async Function DownloadAndSaveProductByIDListAsync(myStore As SmartCalteVanERPStore, sgeProductIdList As List(Of String), progress As IProgress(Of Integer), paramConnection As SqlClient.SqlConnection, sbError As System.Text.StringBuilder) As Task(Of List(Of String))


        Try
            Dim myResponse As New List(Of GetMultipleProductByID_ResponseParam)
            Dim myPage As New GetMultipleProductByID_ResponseParam.GetMultipleResponseByID
            Dim lastResponseJson As String = String.Empty

            myResponse = Await myCalteVanERPManager.GetMultipleProductByIDAsync(sgeProductIdList, progress, myStore.OrderDownloadAsyncLimit, sbError)
            If myCalteVanERPManager.RequestDebugInfo IsNot Nothing Then
                lastResponseJson = myCalteVanERPManager.RequestDebugInfo.LastResponseJson
            End If
            Dim sbCommand As New System.Text.StringBuilder
            Dim iCommand As Integer = 0

            Dim SQLCommandList As New List(Of String)
            Dim ItemSync = 50

            For Each itemIDPage As GetMultipleProductByID_ResponseParam In myResponse
                If Not itemIDPage.response Is Nothing Then
                    ' Parses the raw product_list array so each product's own JSON fragment can be
                    ' stored, with iArray kept in step with the typed list.
                    Dim rootArray = JObject.Parse(itemIDPage.JSONResult)("response")("product_list")
                    Dim chkArray As JArray = rootArray

                    Dim iArray As Integer = 0
                    For Each itemID As GetMultipleProductByID_ResponseParam.GetMultipleResponseByID In itemIDPage.response.product_list

                        If itemID IsNot Nothing Then
                            myPage = itemID
                            Dim myCommand As New SymeTra("EXEC dbo.pfMarketplaceCalteVanERPProductAddNewUpdateExists @AcCalteVanERPStoreID#s, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s, @SGE_Product_ID#n, @SGE_Item_ID#n, @SGE_Name#s, @SGE_SKU#s, @SGE_Description#s, @SGE_Brand#s, @SGE_Cost#n, @SGE_Price#n, @SGE_Special_Price#n, @SGE_Special_Date_Start#t, @SGE_Special_Date_End#t, @SGE_Dimension_Length#n, @SGE_Dimension_Width#n, @SGE_Dimension_Height#n, @SGE_Dimension_Unit#s, @SGE_Weight#n, @SGE_Weight_Unit#s, @SGE_Quantity#n, @SGE_Type#s, @SGE_Has_Variants#s, @SGE_Sort_Order#n, @SGE_Status#s, @JSONResult#s, @AcUserID#s")

                            myCommand.SetParameter("AcCalteVanERPStoreID", myStore.AcCalteVanERPStoreID, True)
                            myCommand.SetParameter("AcCompanyID", myStore.AcCompanyID, True)
                            myCommand.SetParameter("AcStockID", String.Empty, True)
                            myCommand.SetParameter("AcStockUOMID", String.Empty, True)
                            myCommand.SetParameter("SGE_Product_ID", myPage.product_id)
                            myCommand.SetParameter("SGE_Item_ID", myPage.item_id)
                            myCommand.SetParameter("SGE_Name", myPage.name, True)
                            myCommand.SetParameter("SGE_SKU", myPage.sku, True)
                            ' Nothing and empty descriptions are both sent as an empty string.
                            If String.IsNullOrEmpty(myPage.description) = True Then
                                myCommand.SetParameter("SGE_Description", String.Empty, True)
                            Else
                                myCommand.SetParameter("SGE_Description", myPage.description, True)
                            End If
                            myCommand.SetParameter("SGE_Brand", myPage.brand, True)
                            myCommand.SetParameter("SGE_Cost", myPage.cost, True)
                            myCommand.SetParameter("SGE_Price", myPage.price, True)
                            myCommand.SetParameter("SGE_Special_Price", myPage.special_price, True)

                            ' The API's own text is passed through as the start date when IsDate
                            ' accepts it. Empty or unreadable text is replaced by the fixed
                            ' fallback literal. The same rule applies to the end date and to both
                            ' variant dates.
                            If Not String.IsNullOrEmpty(myPage.special_date_start) Then
                                If IsDate(myPage.special_date_start) Then
                                    myCommand.SetParameter("SGE_Special_Date_Start", myPage.special_date_start, True)
                                Else
                                    myCommand.SetParameter("SGE_Special_Date_Start", "1899-01-01", True)
                                End If
                            Else
                                myCommand.SetParameter("SGE_Special_Date_Start", "1899-01-01", True)
                            End If
                            If Not String.IsNullOrEmpty(myPage.special_date_end) Then
                                If IsDate(myPage.special_date_end) Then
                                    myCommand.SetParameter("SGE_Special_Date_End", myPage.special_date_end, True)
                                Else
                                    myCommand.SetParameter("SGE_Special_Date_End", "1899-01-01", True)
                                End If
                            Else
                                myCommand.SetParameter("SGE_Special_Date_End", "1899-01-01", True)
                            End If

                            If myPage.dimension IsNot Nothing Then
                                With myPage.dimension
                                    myCommand.SetParameter("SGE_Dimension_Length", .length)
                                    myCommand.SetParameter("SGE_Dimension_Width", .width)
                                    myCommand.SetParameter("SGE_Dimension_Height", .height)
                                    myCommand.SetParameter("SGE_Dimension_Unit", .dimension_unit, True)
                                End With
                            Else
                                myCommand.SetParameter("SGE_Dimension_Length", 0)
                                myCommand.SetParameter("SGE_Dimension_Width", 0)
                                myCommand.SetParameter("SGE_Dimension_Height", 0)
                                myCommand.SetParameter("SGE_Dimension_Unit", String.Empty, True)
                            End If

                            If myPage.weight IsNot Nothing Then
                                With myPage.weight
                                    myCommand.SetParameter("SGE_Weight", .weight, True)
                                    myCommand.SetParameter("SGE_Weight_Unit", .weight_unit, True)
                                End With
                            Else
                                myCommand.SetParameter("SGE_Weight", 0)
                                myCommand.SetParameter("SGE_Weight_Unit", String.Empty, True)
                            End If

                            myCommand.SetParameter("SGE_Quantity", myPage.quantity)
                            myCommand.SetParameter("SGE_Quantity", myPage.quantity)
                            myCommand.SetParameter("SGE_Type", myPage.type, True)

                            ' Variant EXEC statements for this product collect here and are
                            ' appended after the product's own statement, so the product row comes
                            ' first in the batch.
                            Dim sqlVaraint As New Text.StringBuilder

                            ' Has_Variants is Y when the variants array is non-empty and N
                            ' otherwise.
                            If myPage.variants.Length > 0 Then
                                myCommand.SetParameter("SGE_Has_Variants", "Y", True)
                                For Each varaint As GetMultipleProductByID_ResponseParam._Variant In myPage.variants

                                    Dim SMManualCommand As New SymeTra("EXEC dbo.pfMarketplaceCalteVanERPProductVariantAddNewUpdateExists @AcCalteVanERPStoreID#s, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s, @SGE_Product_ID#n, @SGE_Product_Variant_ID#n, @SGE_Item_ID#n, @SGE_SKU#s, @SGE_Image_URL#s, @SGE_Image_Thumbnail_URL#s, @SGE_Barcode#s, @SGE_Width#n, @SGE_Length#n, @SGE_Height#n, @SGE_Dimension_Unit#s, @SGE_Weight#n, @SGE_Weight_Unit#s, @SGE_Cost#n, @SGE_Price#n, @SGE_Special_Price#n, @SGE_Special_Date_Start#t, @SGE_Special_Date_End#t, @SGE_Quantity#n, @SGE_Free_Shipping#s, @SGE_Taxable#n, @SGE_Set_Allocated_Stock#n, @SGE_Status#s, @AcUserID#s")
                                    SMManualCommand.SetParameter("AcCalteVanERPStoreID", myStore.AcCalteVanERPStoreID, True)
                                    SMManualCommand.SetParameter("AcCompanyID", myStore.AcCompanyID, True)
                                    SMManualCommand.SetParameter("AcStockID", String.Empty, True)
                                    SMManualCommand.SetParameter("AcStockUOMID", String.Empty, True)
                                    SMManualCommand.SetParameter("SGE_Product_ID", myPage.product_id)
                                    SMManualCommand.SetParameter("SGE_Product_Variant_ID", varaint.product_variant_id)
                                    SMManualCommand.SetParameter("SGE_Item_ID", varaint.item_id)
                                    SMManualCommand.SetParameter("SGE_SKU", varaint.sku, True)

                                    ' Image URLs default to empty strings when the image object or
                                    ' either URL is Nothing.
                                    Dim varaintImageURL As String = String.Empty
                                    Dim varaintthumbnailURL As String = String.Empty
                                    If Not varaint.image Is Nothing Then
                                        With varaint.image
                                            If Not .image_url Is Nothing Then
                                                varaintImageURL = .image_url
                                            End If
                                            If Not .thumbnail_url Is Nothing Then
                                                varaintthumbnailURL = .thumbnail_url
                                            End If
                                        End With
                                    End If
                                    SMManualCommand.SetParameter("SGE_Image_URL", varaintImageURL, True)
                                    SMManualCommand.SetParameter("SGE_Image_Thumbnail_URL", varaintthumbnailURL, True)

                                    SMManualCommand.SetParameter("SGE_Barcode", varaint.barcode, True)
                                    SMManualCommand.SetParameter("SGE_Width", varaint.width, True)
                                    SMManualCommand.SetParameter("SGE_Length", varaint.length, True)
                                    SMManualCommand.SetParameter("SGE_Height", varaint.height, True)
                                    SMManualCommand.SetParameter("SGE_Dimension_Unit", varaint.dimension_unit, True)
                                    SMManualCommand.SetParameter("SGE_Weight", varaint.weight, True)
                                    SMManualCommand.SetParameter("SGE_Weight_Unit", varaint.weight_unit, True)
                                    SMManualCommand.SetParameter("SGE_Cost", varaint.cost, True)
                                    SMManualCommand.SetParameter("SGE_Price", varaint.price, True)
                                    SMManualCommand.SetParameter("SGE_Special_Price", varaint.special_price, True)


                                    If Not String.IsNullOrEmpty(varaint.special_date_start) Then
                                        If IsDate(varaint.special_date_start) Then
                                            SMManualCommand.SetParameter("SGE_Special_Date_Start", varaint.special_date_start, True)
                                        Else
                                            SMManualCommand.SetParameter("SGE_Special_Date_Start", "1899-01-01", True)
                                        End If
                                    Else
                                        SMManualCommand.SetParameter("SGE_Special_Date_Start", "1899-01-01", True)
                                    End If
                                    If Not String.IsNullOrEmpty(varaint.special_date_end) Then
                                        If IsDate(varaint.special_date_end) Then
                                            SMManualCommand.SetParameter("SGE_Special_Date_End", varaint.special_date_end, True)
                                        Else
                                            SMManualCommand.SetParameter("SGE_Special_Date_End", "1899-01-01", True)
                                        End If
                                    Else
                                        SMManualCommand.SetParameter("SGE_Special_Date_End", "1899-01-01", True)
                                    End If

                                    SMManualCommand.SetParameter("SGE_Quantity", varaint.quantity)
                                    ' free_shipping and set_allocated_stock map YES, in any letter
                                    ' case, to Y and anything else to N.
                                    If varaint.free_shipping.ToUpper = "YES" Then
                                        SMManualCommand.SetParameter("SGE_Free_Shipping", "Y", True)
                                    Else
                                        SMManualCommand.SetParameter("SGE_Free_Shipping", "N", True)
                                    End If
                                    SMManualCommand.SetParameter("SGE_Taxable", varaint.taxable)
                                    If varaint.set_allocated_stock.ToUpper = "YES" Then
                                        SMManualCommand.SetParameter("SGE_Set_Allocated_Stock", "Y", True)
                                    Else
                                        SMManualCommand.SetParameter("SGE_Set_Allocated_Stock", "N", True)
                                    End If


                                    ' Variants are saved with the parent product's status rather
                                    ' than a status of their own.
                                    SMManualCommand.SetParameter("SGE_Status", myPage.status, True)
                                    SMManualCommand.SetParameter("AcUserID", "SMART", True)
                                    sqlVaraint.AppendLine(SMManualCommand.GenerateScript(False))

                                Next
                            Else
                                myCommand.SetParameter("SGE_Has_Variants", "N", True)
                            End If

                            myCommand.SetParameter("SGE_Sort_Order", myPage.sort_order)
                            myCommand.SetParameter("SGE_Status", myPage.status, True)
                            Dim jsonSGEProduct = chkArray(iArray).ToString
                            myCommand.SetParameter("JSONResult", jsonSGEProduct, True)
                            myCommand.SetParameter("AcUserID", "SMART", True)
                            sbCommand.AppendLine(myCommand.GenerateScript(False))
                            ' Batch boundaries in this method come from the page end below, not
                            ' from this count.
                            iCommand += 1
                            iArray += 1

                            If sqlVaraint.Length > 0 Then
                                ' The accumulated variant EXEC lines are passed through SymeTra
                                ' once more, and the result is appended directly after the product
                                ' statement.
                                Dim varaintSMManualCommand As New SymeTra(sqlVaraint.ToString)
                                sbCommand.AppendLine(varaintSMManualCommand.GenerateScript(False))
                            End If

                            myPage = Nothing
                        End If
                    Next
                    ' Closes a batch at the end of each response page, so each page of products,
                    ' with their variants, runs as one SqlCommand.
                    If sbCommand.Length > 0 Then
                        SQLCommandList.Add(sbCommand.ToString)
                        sbCommand.Clear()
                        iCommand = 0
                    End If

                End If
            Next

            Dim iBatchID As Integer = 0
            ' Maximum assumes 50 per batch, though a page batch may hold a different number of
            ' products, so the bar and label move in steps of 50 per batch.
            pbarMaster.Properties.Maximum = SQLCommandList.Count * ItemSync

            For Each sqlCMD As String In SQLCommandList
                pbarMaster.Position = iBatchID
                lblProgress.Text = $"Saving from CalteVan ERP [{myStore.AcCalteVanERPStoreDesc}] product details [{iBatchID}/{SQLCommandList.Count * ItemSync}]..."
                Application.DoEvents()

                ' Each page batch runs with a 600-second timeout and no transaction set on it, so
                ' pages saved before a failure stay written.
                Dim myUpsert As New System.Data.SqlClient.SqlCommand(sqlCMD, paramConnection)
                myUpsert.CommandType = System.Data.CommandType.Text
                myUpsert.CommandTimeout = 600
                myUpsert.ExecuteNonQuery()
                iBatchID += ItemSync
            Next
            SQLCommandList.Clear()

            pbarMaster.Position = pbarMaster.Properties.Maximum
            lblProgress.Text = "CalteVanERP Download Products Completed"
        Catch exx As Exception
            ' The full exception text goes into sbError, and nothing is rethrown.
            sbError.AppendLine("CalteVanERP Download Product Error: " & exx.ToString)
        End Try

        Return sgeProductIdList
    End Function

#End Region

End Class

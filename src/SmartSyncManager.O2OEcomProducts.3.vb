' Copies catalog data from an O2O e-commerce store into SQL Server through stored procedures,
' running every command on a connection the caller supplies, which must already be open for
' ExecuteNonQuery to succeed. The public method writes one product by binding each of its
' properties to a same-named procedure parameter. The two private methods ask SmartO2OEcomManager
' for paged option or manufacturer lists. They then walk each returned page and its data items,
' issuing one procedure call per option value or per manufacturer. Nothing here catches errors, so
' a failed call stops the loop and reaches the caller, while rows already written stay as the
' procedure left them.
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports DevExpress.XtraEditors
Imports Microsoft.VisualBasic.FileIO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Sends the product to a single stored procedure in one round trip. AddWithValue infers each
    ''' SQL type from the runtime value of the property. A property that is Nothing leaves its
    ''' parameter without a value, which SQL Server treats as not supplied, so the procedure's
    ''' default applies or the call fails.
    ''' </summary>
    Public Sub DoO2OProductSaveToDatabase(paramProduct As AcO2OEcomProductM, paramConnection As SqlClient.SqlConnection)

        Dim sCommand As New SqlClient.SqlCommand("pfO2OEcomProductAddNewUpdateExists", paramConnection)
        With sCommand.Parameters
            .AddWithValue("AcO2OEcomStoreID", paramProduct.AcO2OEcomStoreID)
            .AddWithValue("AcCompanyID", paramProduct.AcCompanyID)
            .AddWithValue("AcStockID", paramProduct.AcStockID)
            .AddWithValue("AcStockUOMID", paramProduct.AcStockUOMID)
            .AddWithValue("O2OEcom_ID", paramProduct.O2OEcom_ID.ToString())
            .AddWithValue("O2OEcom_SEO_H1", paramProduct.O2OEcom_SEO_H1)
            .AddWithValue("O2OEcom_Manufacturer", paramProduct.O2OEcom_Manufacturer)
            .AddWithValue("O2OEcom_SKU", paramProduct.O2OEcom_SKU)
            .AddWithValue("O2OEcom_Model", paramProduct.O2OEcom_Model)
            .AddWithValue("O2OEcom_Image", paramProduct.O2OEcom_Image)
            .AddWithValue("O2OEcom_Price", paramProduct.O2OEcom_Price)
            .AddWithValue("O2OEcom_Price_Formatted", paramProduct.O2OEcom_Price_Formatted)
            .AddWithValue("O2OEcom_Tax_Value", paramProduct.O2OEcom_Tax_Value)
            .AddWithValue("O2OEcom_Rating", paramProduct.O2OEcom_Rating)
            .AddWithValue("O2OEcom_Has_Options", paramProduct.O2OEcom_Has_Options)
            .AddWithValue("O2OEcom_Language_ID", paramProduct.O2OEcom_Language_ID.ToString())
            .AddWithValue("O2OEcom_Name", paramProduct.O2OEcom_Name)
            .AddWithValue("O2OEcom_Description", paramProduct.O2OEcom_Description)
            .AddWithValue("O2OEcom_Meta_Description", paramProduct.O2OEcom_Meta_Description)
            .AddWithValue("O2OEcom_Meta_Keyword", paramProduct.O2OEcom_Meta_Keyword)
            .AddWithValue("O2OEcom_Tag", paramProduct.O2OEcom_Tag)
            .AddWithValue("O2OEcom_Minimum", paramProduct.O2OEcom_Minimum)
            .AddWithValue("O2OEcom_UPC", paramProduct.O2OEcom_UPC)
            .AddWithValue("O2OEcom_EAN", paramProduct.O2OEcom_EAN)
            .AddWithValue("O2OEcom_JAN", paramProduct.O2OEcom_JAN)
            .AddWithValue("O2OEcom_ISBN", paramProduct.O2OEcom_ISBN)
            .AddWithValue("O2OEcom_MPN", paramProduct.O2OEcom_MPN)
            .AddWithValue("O2OEcom_Location", paramProduct.O2OEcom_Location)
            .AddWithValue("O2OEcom_Stock_Status", paramProduct.O2OEcom_Stock_Status)
            .AddWithValue("O2OEcom_Manufacturer_ID", paramProduct.O2OEcom_Manufacturer_ID)
            .AddWithValue("O2OEcom_Tax_Class_ID", paramProduct.O2OEcom_Tax_Class_ID)
            .AddWithValue("O2OEcom_Date_Available", paramProduct.O2OEcom_Date_Available)
            .AddWithValue("O2OEcom_Weight", paramProduct.O2OEcom_Weight)
            .AddWithValue("O2OEcom_Weight_Class_ID", paramProduct.O2OEcom_Weight_Class_ID)
            .AddWithValue("O2OEcom_Length", paramProduct.O2OEcom_Length)
            .AddWithValue("O2OEcom_Width", paramProduct.O2OEcom_Width)
            .AddWithValue("O2OEcom_Height", paramProduct.O2OEcom_Height)
            .AddWithValue("O2OEcom_Length_Class_ID", paramProduct.O2OEcom_Length_Class_ID)
            .AddWithValue("O2OEcom_Subtract", paramProduct.O2OEcom_Subtract)
            .AddWithValue("O2OEcom_Sort_Order", paramProduct.O2OEcom_Sort_Order)
            .AddWithValue("O2OEcom_Status", paramProduct.O2OEcom_Status)
            .AddWithValue("O2OEcom_Date_Added", paramProduct.O2OEcom_Date_Added)
            .AddWithValue("O2OEcom_Date_Modified", paramProduct.O2OEcom_Date_Modified)
            .AddWithValue("O2OEcom_Viewed", paramProduct.O2OEcom_Viewed)

            .AddWithValue("O2OEcom_Weight_Class", paramProduct.O2OEcom_Weight_Class)
            .AddWithValue("O2OEcom_Length_Class", paramProduct.O2OEcom_Length_Class)
            .AddWithValue("O2OEcom_Reward", paramProduct.O2OEcom_Reward)
            .AddWithValue("O2OEcom_Points", paramProduct.O2OEcom_Points)
            .AddWithValue("O2OEcom_Keyword", paramProduct.O2OEcom_Keyword)
            .AddWithValue("O2OEcom_Shipping", paramProduct.O2OEcom_Shipping)
            .AddWithValue("O2OEcom_Quantity", paramProduct.O2OEcom_Quantity)
            .AddWithValue("O2OEcom_Currency_ID", paramProduct.O2OEcom_Currency_ID)
            .AddWithValue("O2OEcom_Currency_Code", paramProduct.O2OEcom_Currency_Code)
            .AddWithValue("O2OEcom_Currency_Value", paramProduct.O2OEcom_Currency_Value)
            ' The product's EditBy value is recorded as the acting user, unlike the option and
            ' manufacturer writes below, which pass a fixed user id.
            .AddWithValue("AcUserID", paramProduct.EditBy)

        End With
        sCommand.CommandType = CommandType.StoredProcedure
        ' Raises the timeout from the 30-second default to 600 seconds, so a slow insert-or-update
        ' does not abort the sync.
        sCommand.CommandTimeout = 600
        ' Any rows the procedure returns are ignored; a SqlException from the procedure propagates
        ' to the caller unchanged.
        sCommand.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Skip and limit start empty and are passed to the paged getter along with iData. The loops
    ''' below walk whatever pages the getter has put into iData. If the getter returns False,
    ''' nothing is written.
    ''' </summary>
    Private Sub DoGetO2OEcomProductOptions(paramO2OEcomStore As SmartO2OEcomStore, paramCompanyID As String, paramConnection As SqlClient.SqlConnection)

        Dim sv As New SmartO2OEcomManager(paramO2OEcomStore)
        Dim iData As New List(Of SmartO2OEcom_ProductOptionsAPI_GetProductOptions)
        Dim iSkip As String = String.Empty
        Dim iLimit As String = String.Empty
        If sv.GetProductOptionsByPage(iData, iSkip, iLimit) Then
            ' A single bData instance is reused for every row. Option-level fields are reassigned
            ' once per option and value-level fields once per value, and each row's parameters are
            ' read from it just before execution.
            Dim bData As New AcO2OEcomProductOptionsMaster
            For Each iItem In iData
                For Each iItemData In iItem.data
                    With bData
                        .AcO2OEcomStoreID = paramO2OEcomStore.AcO2OEcomStoreID
                        .AcCompanyID = paramCompanyID
                        .O2OEcom_Option_ID = iItemData.option_id
                        .O2OEcom_Option_Name = iItemData.name
                        .O2OEcom_Option_Sort_Order = iItemData.sort_order
                        ' Each option value becomes its own row, so an option with no values
                        ' writes nothing at all.
                        For Each iOptionItem In iItemData.option_values
                            Dim sCommand As SqlClient.SqlCommand
                            Dim sParam As SqlClient.SqlParameterCollection
                            .O2OEcom_OptionValue_ID = iOptionItem.option_value_id
                            ' Only the last description enumerated survives. For example, a value
                            ' described in two languages is saved with the second name and
                            ' language id. A value with no descriptions keeps the name and
                            ' language of the value handled before it.
                            For Each iOptionItemName In iOptionItem.option_value_description
                                .O2OEcom_OptionValue_Name = iOptionItemName.Value.name
                                .O2OEcom_OptionValue_Language_ID = iOptionItemName.Value.language_id
                            Next
                            ' A missing image becomes an empty string, so the parameter always
                            ' carries a value instead of being treated as not supplied.
                            If iOptionItem.image IsNot Nothing Then
                                .O2OEcom_OptionValue_Image = iOptionItem.image
                            Else
                                .O2OEcom_OptionValue_Image = String.Empty
                            End If
                            If iOptionItem.thumb IsNot Nothing Then
                                .O2OEcom_OptionValue_Thumb = iOptionItem.thumb
                            Else
                                .O2OEcom_OptionValue_Thumb = String.Empty
                            End If
                            .O2OEcom_OptionValue_Sort_Order = iOptionItem.sort_order


                            ' A new command is built for every option value and executed
                            ' immediately on the shared connection, giving one round trip per
                            ' value.
                            sCommand = New SqlClient.SqlCommand("pfims51310AcO2OEcomProductOptionsMasterAddNewUpdateExists", paramConnection)
                            sParam = sCommand.Parameters
                            ' A fresh GUID is generated for every call, so no two calls ever pass
                            ' the same master id.
                            sParam.AddWithValue("AcO2OEcomProductOptionsMasterID", Guid.NewGuid().ToString())
                            sParam.AddWithValue("AcO2OEcomStoreID", paramO2OEcomStore.AcO2OEcomStoreID)
                            sParam.AddWithValue("AcCompanyID", bData.AcCompanyID)
                            ' The option and value ids go to the procedure as strings, matching
                            ' the text form used for product ids above.
                            sParam.AddWithValue("O2OEcom_Option_ID", bData.O2OEcom_Option_ID.ToString)
                            sParam.AddWithValue("O2OEcom_Option_Name", bData.O2OEcom_Option_Name)
                            sParam.AddWithValue("O2OEcom_Option_Sort_Order", bData.O2OEcom_Option_Sort_Order)
                            sParam.AddWithValue("O2OEcom_OptionValue_ID", bData.O2OEcom_OptionValue_ID.ToString)
                            sParam.AddWithValue("O2OEcom_OptionValue_Name", bData.O2OEcom_OptionValue_Name)
                            sParam.AddWithValue("O2OEcom_OptionValue_Language_ID", bData.O2OEcom_OptionValue_Language_ID.ToString)
                            sParam.AddWithValue("O2OEcom_OptionValue_Image", bData.O2OEcom_OptionValue_Image)
                            sParam.AddWithValue("O2OEcom_OptionValue_Thumb", bData.O2OEcom_OptionValue_Thumb)
                            sParam.AddWithValue("O2OEcom_OptionValue_Sort_Order", bData.O2OEcom_OptionValue_Sort_Order)
                            ' The fixed user id "SMART" is recorded for every option row, whoever
                            ' triggered the sync.
                            sParam.AddWithValue("UserID", "SMART")
                            sCommand.CommandType = CommandType.StoredProcedure
                            sCommand.CommandTimeout = 600
                            ' A failure here ends both loops, and option values later in the list
                            ' are not written.
                            sCommand.ExecuteNonQuery()

                        Next
                    End With
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Follows the same fetch-then-walk pattern as the options method, but writes one row per
    ''' manufacturer. Each row carries the store id, the company id and the manufacturer's own
    ''' fields.
    ''' </summary>
    Private Sub DoGetO2OEcomManufacturer(paramO2OEcomStore As SmartO2OEcomStore, paramCompanyID As String, paramConnection As SqlClient.SqlConnection)

        Dim sv As New SmartO2OEcomManager(paramO2OEcomStore)
        Dim iData As New List(Of SmartO2OEcom_ManufacturersAPI_GetManufacturers)
        Dim iSkip As String = String.Empty
        Dim iLimit As String = String.Empty
        ' When the getter returns False, no manufacturer rows are written and the method returns
        ' quietly.
        If sv.GetManufacturersByPage(iData, iSkip, iLimit) Then
            With paramO2OEcomStore
                For Each iItem In iData
                    For Each iItemData In iItem.data
                        Dim sCommand As SqlClient.SqlCommand
                        Dim sParam As SqlClient.SqlParameterCollection
                        sCommand = New SqlClient.SqlCommand("pfims51310AcO2OEcomManufacturerMasterAddNewUpdateExists", paramConnection)
                        sParam = sCommand.Parameters
                        sParam.AddWithValue("AcO2OEcomStoreID", paramO2OEcomStore.AcO2OEcomStoreID)
                        sParam.AddWithValue("AcCompanyID", paramCompanyID)
                        ' The manufacturer id is converted to a string, so it reaches the
                        ' procedure as text.
                        sParam.AddWithValue("O2OEcom_Manufacturer_ID", iItemData.manufacturer_id.ToString)
                        sParam.AddWithValue("O2OEcom_Manufacturer_Name", iItemData.name)
                        sParam.AddWithValue("O2OEcom_Manufacturer_Sort_Order", iItemData.sort_order)
                        ' A null image is replaced with an empty string, keeping the image
                        ' parameter present on every call.
                        If iItemData.image IsNot Nothing Then
                            sParam.AddWithValue("O2OEcom_Manufacturer_Image", iItemData.image)
                        Else
                            sParam.AddWithValue("O2OEcom_Manufacturer_Image", String.Empty)
                        End If
                        ' Manufacturer rows also record the fixed user id "SMART".
                        sParam.AddWithValue("UserID", "SMART")
                        sCommand.CommandType = CommandType.StoredProcedure
                        sCommand.CommandTimeout = 600
                        ' Each manufacturer is committed by its own call, so a failure partway
                        ' through leaves the earlier manufacturers already saved.
                        sCommand.ExecuteNonQuery()
                    Next
                Next
            End With
        End If

    End Sub
End Class

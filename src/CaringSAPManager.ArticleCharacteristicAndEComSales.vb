Imports System.Data.SqlClient

Partial Public Class CaringSAPManager

#Region "Article Characteristic"
    ''' <summary>
    ''' The four working tables are built when a manager instance initializes its fields. Full and
    ''' delta tables share one layout each and differ only in table name, which matches the
    ''' destination name their save methods pass.
    ''' </summary>
    Private FdtAcCARArticleCharacteristic As DataTable = Datatable_AcCARArticleCharacteristic("AcCARArticleCharacteristic")
    Private FdtAcCARArticleCharacteristicDelta As DataTable = Datatable_AcCARArticleCharacteristic("AcCARArticleCharacteristicDelta")
    Private FdtAcCARArticleIngredient As DataTable = Datatable_AcCARArticleIngredient("AcCARArticleIngredient")
    Private FdtAcCARArticleIngredientDelta As DataTable = Datatable_AcCARArticleIngredient("AcCARArticleIngredientDelta")

    ''' <summary>
    ''' The setter swaps the whole table, so a replacement must keep the column names of
    ''' Datatable_AcCARArticleCharacteristic. The save maps every column of the table by name to a
    ''' destination column.
    ''' </summary>
    Public Property dtAcCARArticleCharacteristic As DataTable
        Get
            Return FdtAcCARArticleCharacteristic
        End Get
        Set(value As DataTable)
            FdtAcCARArticleCharacteristic = value
        End Set
    End Property

    ''' <summary>
    ''' The delta save deletes by AcStockID before writing, so any table assigned here must have
    ''' that column.
    ''' </summary>
    Public Property dtAcCARArticleCharacteristicDelta As DataTable
        Get
            Return FdtAcCARArticleCharacteristicDelta
        End Get
        Set(value As DataTable)
            FdtAcCARArticleCharacteristicDelta = value
        End Set
    End Property

    ''' <summary>
    ''' Ingredient rows have a composite key of AcStockID and ZCAR_Key, so adding a second row for
    ''' the same article and key throws a ConstraintException.
    ''' </summary>
    Public Property dtAcCARArticleIngredient As DataTable
        Get
            Return FdtAcCARArticleIngredient
        End Get
        Set(value As DataTable)
            FdtAcCARArticleIngredient = value
        End Set
    End Property

    ''' <summary>
    ''' Its save deletes and rewrites by AcStockID, like the characteristic delta.
    ''' </summary>
    Public Property dtAcCARArticleIngredientDelta As DataTable
        Get
            Return FdtAcCARArticleIngredientDelta
        End Get
        Set(value As DataTable)
            FdtAcCARArticleIngredientDelta = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the empty layout for the characteristics of an article, one row per characteristic
    ''' returned by the article characteristic service. The task runs merge their rows into it by
    ''' column name, with the Key and Value columns renamed to the ZCAR_ names.
    ''' </summary>
    Public Shared Function Datatable_AcCARArticleCharacteristic(paramTableName As String) As DataTable
        Dim vNewDataTable As New DataTable(paramTableName)
        Dim vNewColumn As DataColumn

        ' This ID alone is the primary key, so each row needs a distinct, non-null ID before it
        ' can be added.
        vNewColumn = vNewDataTable.Columns.Add("AcCARArticleCharacteristicID", GetType(System.String))
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcStockID", GetType(System.String))
        ' With MaxLength 20, setting a longer article ID on a row throws at once, before any save
        ' is attempted.
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        ' ItemNo and the ZCAR_ columns allow nulls; a null value is copied to the database as
        ' NULL.
        vNewDataTable.Columns.Add("ItemNo", GetType(System.Int32))
        vNewDataTable.Columns.Add("ZCAR_Key", GetType(System.String))
        vNewDataTable.Columns.Add("ZCAR_KeyDescription", GetType(System.String))
        vNewDataTable.Columns.Add("ZCAR_Value", GetType(System.String))
        vNewDataTable.Columns.Add("ZCAR_ValueDescription", GetType(System.String))

        ' The key is the ID alone, so one article may have any number of rows, one per
        ' characteristic.
        vNewDataTable.PrimaryKey = {vNewDataTable.Columns("AcCARArticleCharacteristicID")}

        Return vNewDataTable
    End Function

    ''' <summary>
    ''' Builds the empty layout for the ingredient characteristics (ZCAR_INGREDIENT1 to 4) of an
    ''' article, one row per article and key.
    ''' </summary>
    Public Shared Function Datatable_AcCARArticleIngredient(paramTableName As String) As DataTable
        Dim vNewDataTable As New DataTable(paramTableName)
        Dim vNewColumn As DataColumn

        vNewColumn = vNewDataTable.Columns.Add("AcStockID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        ' ZCAR_Key cannot be null because it forms part of the primary key below.
        vNewColumn = vNewDataTable.Columns.Add("ZCAR_Key", GetType(System.String))
        vNewColumn.AllowDBNull = False

        vNewDataTable.Columns.Add("ZCAR_Value", GetType(System.String))
        vNewDataTable.Columns.Add("ZCAR_KeyDescription", GetType(System.String))
        vNewDataTable.Columns.Add("ZCAR_ValueDescription", GetType(System.String))

        ' Example: the rows (A1, ZCAR_INGREDIENT1) and (A1, ZCAR_INGREDIENT2) can coexist, but a
        ' second (A1, ZCAR_INGREDIENT1) is refused.
        vNewDataTable.PrimaryKey = {vNewDataTable.Columns("AcStockID"), vNewDataTable.Columns("ZCAR_Key")}

        Return vNewDataTable
    End Function

    ''' <summary>
    ''' Replaces the contents of AcCARArticleCharacteristic with FdtAcCARArticleCharacteristic
    ''' (full load: truncate, then bulk copy).
    ''' </summary>
    Public Function DoSaveToDatabase_AcCARArticleCharacteristic(ByRef paramErrorLog As String) As Boolean
        ' True selects the truncate path, so rows of articles missing from the table are removed
        ' as well.
        Return DoSaveToDatabase_ArticleCharacteristicTable(FdtAcCARArticleCharacteristic, "AcCARArticleCharacteristic", True, paramErrorLog)
    End Function

    ''' <summary>
    ''' Replaces, in AcCARArticleCharacteristicDelta, the rows of the articles held in
    ''' FdtAcCARArticleCharacteristicDelta (delete by article, then bulk copy).
    ''' </summary>
    Public Function DoSaveToDatabase_AcCARArticleCharacteristicDelta(ByRef paramErrorLog As String) As Boolean
        ' False deletes only the articles present in the table, so an empty delta table deletes
        ' nothing and writes nothing.
        Return DoSaveToDatabase_ArticleCharacteristicTable(FdtAcCARArticleCharacteristicDelta, "AcCARArticleCharacteristicDelta", False, paramErrorLog)
    End Function

    ''' <summary>
    ''' Replaces the contents of AcCARArticleIngredient with FdtAcCARArticleIngredient (full load).
    ''' </summary>
    Public Function DoSaveToDatabase_AcCARArticleIngredient(ByRef paramErrorLog As String) As Boolean
        ' Full load, so the whole ingredient table is cleared before the copy.
        Return DoSaveToDatabase_ArticleCharacteristicTable(FdtAcCARArticleIngredient, "AcCARArticleIngredient", True, paramErrorLog)
    End Function

    ''' <summary>
    ''' Replaces, in AcCARArticleIngredientDelta, the rows of the articles held in
    ''' FdtAcCARArticleIngredientDelta.
    ''' </summary>
    Public Function DoSaveToDatabase_AcCARArticleIngredientDelta(ByRef paramErrorLog As String) As Boolean
        ' Delta load, so ingredient rows of other articles stay in place.
        Return DoSaveToDatabase_ArticleCharacteristicTable(FdtAcCARArticleIngredientDelta, "AcCARArticleIngredientDelta", False, paramErrorLog)
    End Function

    ''' <summary>
    ''' A full load truncates the table first. A delta load deletes only the rows of the articles
    ''' being written, so saving one article at a time keeps the articles saved before it. Columns
    ''' are mapped by name. Returns False and sets paramErrorLog on any failure.
    ''' </summary>
    Private Function DoSaveToDatabase_ArticleCharacteristicTable(paramTable As DataTable, paramDestinationTableName As String, paramIsFullLoad As Boolean, ByRef paramErrorLog As String) As Boolean
        Dim vSuccess As Boolean = False

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open()

                ' AcceptChanges commits pending edits and removes rows marked Deleted, so the
                ' table written below holds only live rows.
                paramTable.AcceptChanges()

                ' The batch size equals the row count, so a load goes to the server as one batch.
                ' For example, 350 rows give a BatchSize of 350.
                Dim vBatchSize As Integer = paramTable.Rows.Count
                ' An empty table falls back to BATCH_COMMIT_COUNT rather than 0. With no rows, the
                ' bulk copy writes nothing either way.
                If vBatchSize = 0 Then
                    vBatchSize = BATCH_COMMIT_COUNT
                End If

                ' The truncate or delete runs on the same connection as the copy but outside any
                ' transaction. If the copy then throws, the removed rows stay removed and the
                ' method returns False.
                If paramIsFullLoad Then
                    ' The table name is joined into the SQL text because TRUNCATE cannot take it
                    ' as a parameter. The four wrappers in this region each pass a fixed name.
                    Using vCommand As New SqlCommand("TRUNCATE TABLE " & paramDestinationTableName, vConnection)
                        vCommand.CommandType = CommandType.Text
                        vCommand.CommandTimeout = COMMAND_TIME_OUT
                        vCommand.ExecuteNonQuery()
                    End Using
                Else
                    ' Example: rows for A1, A1 and B2 give the list A1, B2, so two DELETE
                    ' statements run, one for each article.
                    Dim vStockIDList = paramTable.AsEnumerable().Select(Function(r) r("AcStockID").ToString).Distinct().ToList()
                    For Each vAcStockID As String In vStockIDList
                        ' One statement runs per article, so a table holding many articles makes
                        ' as many round trips before the copy.
                        Using vCommand As New SqlCommand("DELETE " & paramDestinationTableName & " WHERE AcStockID = @AcStockID", vConnection)
                            vCommand.CommandType = CommandType.Text
                            vCommand.Parameters.AddWithValue("AcStockID", vAcStockID)
                            vCommand.CommandTimeout = COMMAND_TIME_OUT
                            vCommand.ExecuteNonQuery()
                        End Using
                    Next
                End If

                ' This runs after the deletes on the same open connection, so the new rows take
                ' the place of those just removed for the same articles.
                Using vBulkCopy As New SqlBulkCopy(vConnection)
                    vBulkCopy.DestinationTableName = paramDestinationTableName
                    vBulkCopy.BulkCopyTimeout = COMMAND_TIME_OUT
                    vBulkCopy.BatchSize = vBatchSize
                    ' Each column is mapped to a destination column of the same name. A DataTable
                    ' column with no match in the destination makes WriteToServer throw, which
                    ' ends in the Catch.
                    For Each vColumn As DataColumn In paramTable.Columns
                        vBulkCopy.ColumnMappings.Add(vColumn.ColumnName, vColumn.ColumnName)
                    Next
                    vBulkCopy.WriteToServer(paramTable)
                End Using

                vSuccess = True
            Catch ex As Exception
                ' paramErrorLog receives only ex.Message. When the save succeeds, it keeps
                ' whatever value the caller gave it.
                paramErrorLog = ex.Message
                vSuccess = False
            Finally
                ' The connection is closed here and disposed again at End Using, so it is closed
                ' on every path, including the failure path.
                vConnection.Close()
            End Try
        End Using

        Return vSuccess
    End Function
#End Region

#Region "ECom Sales Order"
    ''' <summary>
    ''' Reads the e-commerce sales order headers (AcBIGEcomSalesM) ready for upload. Same contract
    ''' as the TikTok header read: paramResult changes only on success, and paramErrorLog only on
    ''' failure.
    ''' </summary>
    Public Function DoGetEComSalesOrdersReadyUploadHeader(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim vSuccess As Boolean = False

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open()

                ' The procedure alone decides which headers are ready; this call sends no
                ' parameters and adds no filter.
                Using vSQLCommand As New SqlCommand("pfGetAcBIGEcomSalesMReadyUpload", vConnection)
                    vSQLCommand.CommandType = CommandType.StoredProcedure
                    vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                    Using vSQLDataAdapter As New SqlDataAdapter(vSQLCommand)
                        ' A fresh table is filled and assigned only after Fill succeeds, so on an
                        ' error the caller's paramResult keeps its earlier value.
                        Dim vDataTable As New DataTable
                        vSQLDataAdapter.Fill(vDataTable)
                        paramResult = vDataTable
                    End Using
                End Using

                vSuccess = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        Return vSuccess
    End Function

    ''' <summary>
    ''' Reads the lines and the tenders of one e-commerce sales order, as the first and second
    ''' result sets of the procedure.
    ''' </summary>
    Public Function DoGetEComSalesOrdersReadyUploadDetails(paramDocumentNo As String, ByRef paramResult As DataSet) As Boolean
        Dim vSuccess As Boolean = False

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open()

                Using vSQLCommand As New SqlCommand("pfGetAcBIGEcomSalesDetailsReadyUploadByDocumentNo", vConnection)
                    ' paramDocumentNo is sent as the AcBIGEcomSalesMID parameter of the procedure.
                    vSQLCommand.Parameters.AddWithValue("AcBIGEcomSalesMID", paramDocumentNo)
                    vSQLCommand.CommandType = CommandType.StoredProcedure
                    vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                    Using vSQLDataAdapter As New SqlDataAdapter(vSQLCommand)
                        Dim vDataSet As New DataSet
                        ' Fill on a DataSet adds one table per result set in the procedure's
                        ' order: Tables(0) for the lines and Tables(1) for the tenders.
                        vSQLDataAdapter.Fill(vDataSet)
                        paramResult = vDataSet
                    End Using
                End Using

                vSuccess = True
            Catch ex As Exception
                ' Unlike the header read, this method has no error log, so on failure the caller
                ' sees only False and an unchanged paramResult.
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        Return vSuccess
    End Function

    ''' <summary>
    ''' Same contract as the TikTok status update, written to the e-commerce sales order header.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_ECom_Sales_Orders_Sync_Status(paramAcBIGEcomSalesMID As String, paramLastSyncDate As Date, paramSyncStartTime As Date, paramSyncEndTime As Date, paramSyncStatus As String, paramSyncLog As String, paramSyncTriggerMethod As String, paramSyncBy As String,
                                                                 paramResponseStatus As String, paramResponseMessage As String, paramCARResponseCount As Integer, paramCARResponseMsgTyp As String, paramCARResponseMsgNo As String, paramCARResponseMsgId As String, paramCARResponseMessage As String, paramCARResponseMessageV1 As String, paramCARResponseMessageV2 As String, paramCARResponseMessageV3 As String, paramCARResponseMessageV4 As String, paramRequestMessageJson As String) As Boolean

        Dim vSuccess As Boolean = False
        ' Nothing becomes an empty string here because AddWithValue with Nothing leaves the
        ' parameter without a value, and SQL Server then treats it as not supplied.
        If paramResponseStatus Is Nothing Then paramResponseStatus = String.Empty
        If paramResponseMessage Is Nothing Then paramResponseMessage = String.Empty
        If paramCARResponseMsgTyp Is Nothing Then paramCARResponseMsgTyp = String.Empty
        If paramCARResponseMsgNo Is Nothing Then paramCARResponseMsgNo = String.Empty
        If paramCARResponseMsgId Is Nothing Then paramCARResponseMsgId = String.Empty
        If paramCARResponseMessage Is Nothing Then paramCARResponseMessage = String.Empty
        If paramCARResponseMessageV1 Is Nothing Then paramCARResponseMessageV1 = String.Empty
        If paramCARResponseMessageV2 Is Nothing Then paramCARResponseMessageV2 = String.Empty
        If paramCARResponseMessageV3 Is Nothing Then paramCARResponseMessageV3 = String.Empty
        If paramCARResponseMessageV4 Is Nothing Then paramCARResponseMessageV4 = String.Empty

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open()
                ' One call writes the sync times, the status, the trigger and the ERP message
                ' fields onto the header row. Each message row is added separately through
                ' DoSaveToDatabase_Add_ECom_Sales_Orders_WebService_Response.
                Using vSQLCommand As New SqlCommand("pfAcBIGEcomSalesMUpdateSyncStatus", vConnection)
                    vSQLCommand.Parameters.AddWithValue("AcBIGEcomSalesMID", paramAcBIGEcomSalesMID)
                    vSQLCommand.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                    vSQLCommand.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                    vSQLCommand.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                    vSQLCommand.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                    vSQLCommand.Parameters.AddWithValue("SyncLog", paramSyncLog)
                    vSQLCommand.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                    vSQLCommand.Parameters.AddWithValue("SyncBy", paramSyncBy)

                    vSQLCommand.Parameters.AddWithValue("ResponseMessage", paramResponseMessage)
                    vSQLCommand.Parameters.AddWithValue("CARResponseCount", paramCARResponseCount)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMsgTyp", paramCARResponseMsgTyp)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMsgNo", paramCARResponseMsgNo)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMsgId", paramCARResponseMsgId)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMessage", paramCARResponseMessage)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMessageV1", paramCARResponseMessageV1)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMessageV2", paramCARResponseMessageV2)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMessageV3", paramCARResponseMessageV3)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMessageV4", paramCARResponseMessageV4)

                    ' The request JSON is passed in the same call as the reply fields, so both
                    ' reach the procedure together.
                    vSQLCommand.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)

                    vSQLCommand.CommandType = CommandType.StoredProcedure
                    vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                    vSQLCommand.ExecuteNonQuery()
                End Using

                vSuccess = True
            Catch ex As Exception
                ' Failure returns False with no message, so a caller cannot tell a connection
                ' error from an error raised by the procedure.
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        Return vSuccess
    End Function

    ''' <summary>
    ''' One row per ERP return message for an e-commerce sales order.
    ''' </summary>
    Public Function DoSaveToDatabase_Add_ECom_Sales_Orders_WebService_Response(paramAcBIGEcomSalesMID As String, paramItemNo As Integer, paramCARResponseMsgTyp As String, paramCARResponseMsgNo As String,
paramCARResponseMsgId As String, paramCARResponseMessage As String, paramCARResponseMessageV1 As String, paramCARResponseMessageV2 As String, paramCARResponseMessageV3 As String, paramCARResponseMessageV4 As String) As Boolean

        Dim vSuccess As Boolean = False

        ' Each message field gets the same Nothing-to-empty default as in the status update, for
        ' the same reason.
        If paramCARResponseMsgTyp Is Nothing Then paramCARResponseMsgTyp = String.Empty
        If paramCARResponseMsgNo Is Nothing Then paramCARResponseMsgNo = String.Empty
        If paramCARResponseMsgId Is Nothing Then paramCARResponseMsgId = String.Empty
        If paramCARResponseMessage Is Nothing Then paramCARResponseMessage = String.Empty
        If paramCARResponseMessageV1 Is Nothing Then paramCARResponseMessageV1 = String.Empty
        If paramCARResponseMessageV2 Is Nothing Then paramCARResponseMessageV2 = String.Empty
        If paramCARResponseMessageV3 Is Nothing Then paramCARResponseMessageV3 = String.Empty
        If paramCARResponseMessageV4 Is Nothing Then paramCARResponseMessageV4 = String.Empty

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open()
                Using vSQLCommand As New SqlCommand("pfAcBIGEcomSalesResponseInsert", vConnection)
                    vSQLCommand.Parameters.AddWithValue("AcBIGEcomSalesMID", paramAcBIGEcomSalesMID)
                    ' Each call inserts one row, so a reply with three messages needs three calls,
                    ' each told apart by its own paramItemNo.
                    vSQLCommand.Parameters.AddWithValue("ItemNo", paramItemNo)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMsgTyp", paramCARResponseMsgTyp)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMsgNo", paramCARResponseMsgNo)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMsgId", paramCARResponseMsgId)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMessage", paramCARResponseMessage)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMessageV1", paramCARResponseMessageV1)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMessageV2", paramCARResponseMessageV2)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMessageV3", paramCARResponseMessageV3)
                    vSQLCommand.Parameters.AddWithValue("CARResponseMessageV4", paramCARResponseMessageV4)

                    vSQLCommand.CommandType = CommandType.StoredProcedure
                    vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                    vSQLCommand.ExecuteNonQuery()
                End Using

                vSuccess = True
            Catch ex As Exception
                ' As with the status update, the exception is dropped and only False reaches the
                ' caller.
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        Return vSuccess
    End Function
#End Region

End Class

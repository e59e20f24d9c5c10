' Copies article, barcode, site, price-condition, promotion, stock-balance and MAP rows held in
' the class's DataTable fields into SQL Server tables, and runs stored procedures that apply
' article, site, brand and category changes on the server. Two loading patterns are used: the
' barcode, site and price tables are truncated and then refilled by per-row stored-procedure calls
' sent in text batches, while the promotion, balance and MAP tables are emptied and then refilled
' with SqlBulkCopy. Every method opens its own connection from FDBConnectionString and uses the
' shared BATCH_COMMIT_COUNT and COMMAND_TIME_OUT values. Each method returns True on success, or
' False with the exception message in paramErrorLog. The DataTable a method reads must already
' hold the rows to save when it is called, and none of these methods calls another.
Imports System.Data.SqlClient
Imports System.Text
Imports CsvHelper
Imports CsvHelper.Configuration
Imports SmartAccLibrary

Partial Public Class CaringSAPManager

    ''' <summary>
    ''' Replaces the whole AcCARArticleDeletedBarcode table with the rows of
    ''' FdtAcCARArticleDeletedBarcode: truncate, then one stored-procedure call per row, sent in
    ''' text batches of BATCH_COMMIT_COUNT calls over one open connection.
    ''' </summary>
    Function DoSaveToDatabase_AcCARArticleDeletedBarcode(ByRef paramErrorLog As String) As Boolean
        ' The result starts as False so that any exit before the final assignment reports failure.
        DoSaveToDatabase_AcCARArticleDeletedBarcode = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                ' The one-based row counter drives the batch flush below, so the first flush
                ' happens exactly at the BATCH_COMMIT_COUNT-th row rather than one row early.
                Dim i As Integer = 1
                Dim fStatusSQL As SqlCommand

                ' Commits pending DataTable edits, so rows marked deleted are removed and the rest
                ' are Unchanged before Select reads the table.
                FdtAcCARArticleDeletedBarcode.AcceptChanges()

                '#trunc
                fStatusSQL = New SqlCommand("TRUNCATE TABLE AcCARArticleDeletedBarcode", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                ' The truncate runs on its own with no enclosing transaction, so if a later batch
                ' throws, the table keeps only the batches already executed and the method returns
                ' False.
                fStatusSQL.ExecuteNonQuery()


                '#insert row by row
                For Each vdr As System.Data.DataRow In FdtAcCARArticleDeletedBarcode.Select("", "mDateOnly, mDate, AcStockID")
                    ' Rows are sent in ascending mDateOnly, then mDate, then AcStockID order, so
                    ' rows sharing a stock ID reach the procedure oldest first. The text holds
                    ' named placeholders with suffixes that SetParameter fills by name.
                    Dim cmd As New SymeTra("EXEC pfImportAcCARArticleDeletedBarcodeAddNewUpdateExists " &
                              "@AcStockID#s, @mDate#d, @mDateOnly#t ")
                    ' ToString turns a DBNull stock ID into an empty string instead of failing.
                    cmd.SetParameter("AcStockID", vdr.Item("AcStockID").ToString, True)
                    ' Convert.ToDateTime throws on DBNull or unparseable text; the Catch below
                    ' turns that into a False result, and batches already sent stay applied.
                    cmd.SetParameter("mDate", Convert.ToDateTime(vdr.Item("mDate")))
                    cmd.SetParameter("mDateOnly", Convert.ToDateTime(vdr.Item("mDateOnly")))
                    ' Each row becomes one line of script text; lines accumulate in sb until a
                    ' batch is due.
                    sb.AppendLine(cmd.GenerateScript(False))

                    ' With a batch count of 100 and 250 rows, this runs at rows 100 and 200, and
                    ' the last 50 lines go through the flush after the loop.
                    If i Mod BATCH_COMMIT_COUNT = 0 Then
                        fStatusSQL = New SqlCommand(sb.ToString, conn)
                        fStatusSQL.CommandType = CommandType.Text
                        fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                        fStatusSQL.ExecuteNonQuery()
                        ' Clearing the builder keeps the next batch from re-sending lines that
                        ' were already executed.
                        sb.Length = 0
                    End If

                    i = i + 1
                Next

                'last remaining non batch count commit
                If sb.Length > 0 Then
                    ' Sends whatever is left after the last full batch; with zero rows, or a row
                    ' count that divides exactly by the batch size, sb is empty and nothing runs
                    ' here.
                    fStatusSQL = New SqlCommand(sb.ToString, conn)
                    fStatusSQL.CommandType = CommandType.Text
                    fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                    fStatusSQL.ExecuteNonQuery()
                End If


                ' Reached only when the truncate and every batch ran without an exception.
                DoSaveToDatabase_AcCARArticleDeletedBarcode = True
            Catch ex As Exception
                ' Only the message is kept, and only on failure; on success paramErrorLog is left
                ' as the caller passed it.
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARArticleDeletedBarcode = False
            Finally
                ' The connection is closed on both paths, before Using disposes it.
                conn.Close()
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Replaces AcCARArticleBarcode with FdtAcCARArticleBarcode using the same
    ''' truncate-then-batched-script steps as the deleted-barcode save, with six values per row.
    ''' </summary>
    Function DoSaveToDatabase_AcCARArticleBarcode(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARArticleBarcode = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim i As Integer = 1
                Dim fStatusSQL As SqlCommand

                ' Removes rows marked deleted so they are not sent.
                FdtAcCARArticleBarcode.AcceptChanges()

                '#trunc
                fStatusSQL = New SqlCommand("TRUNCATE TABLE AcCARArticleBarcode", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                ' The table is emptied before any barcode is sent, so a failure partway leaves it
                ' holding only the batches already executed.
                fStatusSQL.ExecuteNonQuery()


                '#insert row by row
                For Each vdr As System.Data.DataRow In FdtAcCARArticleBarcode.Select("", "mDateOnly, mDate, AcStockID, AcStockUOMID, StockBarcode")
                    ' The sort key is mDateOnly, mDate, AcStockID, AcStockUOMID, StockBarcode;
                    ' mainGtin is sent but plays no part in the order.
                    Dim cmd As New SymeTra("EXEC pfImportAcCARArticleBarcodeAddNewUpdateExists " &
                              "@AcStockID#s, @AcStockUOMID#s, @mainGtin#s, @StockBarcode#s, @mDate#d, @mDateOnly#t ")
                    cmd.SetParameter("AcStockID", vdr.Item("AcStockID").ToString, True)
                    cmd.SetParameter("AcStockUOMID", vdr.Item("AcStockUOMID").ToString, True)
                    ' A DBNull mainGtin is sent as an empty string, the same as every other text
                    ' column here.
                    cmd.SetParameter("mainGtin", vdr.Item("mainGtin").ToString, True)
                    cmd.SetParameter("StockBarcode", vdr.Item("StockBarcode").ToString, True)
                    ' Both date columns must hold convertible values; a DBNull in either throws
                    ' and ends the whole save with False.
                    cmd.SetParameter("mDate", Convert.ToDateTime(vdr.Item("mDate")))
                    cmd.SetParameter("mDateOnly", Convert.ToDateTime(vdr.Item("mDateOnly")))
                    sb.AppendLine(cmd.GenerateScript(False))

                    ' Batches are cut by row count, not script length, so a batch always holds
                    ' BATCH_COMMIT_COUNT calls whatever their size.
                    If i Mod BATCH_COMMIT_COUNT = 0 Then
                        fStatusSQL = New SqlCommand(sb.ToString, conn)
                        fStatusSQL.CommandType = CommandType.Text
                        fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                        fStatusSQL.ExecuteNonQuery()
                        sb.Length = 0
                    End If

                    i = i + 1
                Next

                'last remaining non batch count commit
                If sb.Length > 0 Then
                    ' Executes the partial final batch, if any lines remain.
                    fStatusSQL = New SqlCommand(sb.ToString, conn)
                    fStatusSQL.CommandType = CommandType.Text
                    fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                    fStatusSQL.ExecuteNonQuery()
                End If


                DoSaveToDatabase_AcCARArticleBarcode = True
            Catch ex As Exception
                ' Returns the failing exception's message; an error inside a batch leaves earlier
                ' batches applied.
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARArticleBarcode = False
            Finally
                conn.Close()
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Replaces AcCARArticleSite with FdtAcCARArticleSite, one procedure call per stock and
    ''' location row, batched like the barcode saves.
    ''' </summary>
    Function DoSaveToDatabase_AcCARArticleSite(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARArticleSite = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim i As Integer = 1
                Dim fStatusSQL As SqlCommand

                ' Clears pending deletions so only current rows are sent.
                FdtAcCARArticleSite.AcceptChanges()

                '#trunc
                fStatusSQL = New SqlCommand("TRUNCATE TABLE AcCARArticleSite", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                ' The table is emptied first, so it ends up holding exactly the rows sent by the
                ' batches that succeeded.
                fStatusSQL.ExecuteNonQuery()


                '#insert row by row
                For Each vdr As System.Data.DataRow In FdtAcCARArticleSite.Select("", "mDateOnly, mDate, AcStockID, AcLocationID")
                    ' Rows go out in mDateOnly, mDate, AcStockID, AcLocationID order;
                    ' articleStatus is passed as text and is not part of the sort.
                    Dim cmd As New SymeTra("EXEC pfImportAcCARArticleSiteAddNewUpdateExists " &
                              "@AcStockID#s, @AcLocationID#s, @articleStatus#s, @mDate#d, @mDateOnly#t ")
                    cmd.SetParameter("AcStockID", vdr.Item("AcStockID").ToString, True)
                    cmd.SetParameter("AcLocationID", vdr.Item("AcLocationID").ToString, True)
                    cmd.SetParameter("articleStatus", vdr.Item("articleStatus").ToString, True)
                    ' As in the other row-by-row saves, a DBNull date here stops the save with
                    ' False after earlier batches have run.
                    cmd.SetParameter("mDate", Convert.ToDateTime(vdr.Item("mDate")))
                    cmd.SetParameter("mDateOnly", Convert.ToDateTime(vdr.Item("mDateOnly")))
                    sb.AppendLine(cmd.GenerateScript(False))

                    ' Same flush rule: every BATCH_COMMIT_COUNT-th row sends the collected script
                    ' and clears it.
                    If i Mod BATCH_COMMIT_COUNT = 0 Then
                        fStatusSQL = New SqlCommand(sb.ToString, conn)
                        fStatusSQL.CommandType = CommandType.Text
                        fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                        fStatusSQL.ExecuteNonQuery()
                        sb.Length = 0
                    End If

                    i = i + 1
                Next

                'last remaining non batch count commit
                If sb.Length > 0 Then
                    ' Sends the leftover lines after the loop; skipped when nothing is pending.
                    fStatusSQL = New SqlCommand(sb.ToString, conn)
                    fStatusSQL.CommandType = CommandType.Text
                    fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                    fStatusSQL.ExecuteNonQuery()
                End If


                DoSaveToDatabase_AcCARArticleSite = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARArticleSite = False
            Finally
                conn.Close()
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Replaces AcCARArticlePriceCondition with the rows of FdtAcCARArticlePriceCondtion, one
    ''' procedure call per row with thirteen values, batched the same way as the other row-by-row
    ''' saves.
    ''' </summary>
    Function DoSaveToDatabase_AcCARArticlePriceCondition(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARArticlePriceCondition = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim i As Integer = 1
                Dim fStatusSQL As SqlCommand

                ' Pending edits are committed on FdtAcCARArticlePriceCondtion, the table this
                ' method reads, so deleted rows are not sent.
                FdtAcCARArticlePriceCondtion.AcceptChanges()

                '#trunc
                fStatusSQL = New SqlCommand("TRUNCATE TABLE AcCARArticlePriceCondition", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                ' The truncate is not undone if a later batch fails, so the table may end up
                ' partly filled.
                fStatusSQL.ExecuteNonQuery()


                '#insert row by row
                For Each vdr As System.Data.DataRow In FdtAcCARArticlePriceCondtion.Select("", "mDateOnly, mDate, AcStockID, AcLocationID, AcStockUOMID, typeCondition, validityStartDate, validityEndDate")
                    ' The sort key includes both validity dates, so rows with the same stock,
                    ' location, unit and condition type are sent in order of validity start date,
                    ' then end date.
                    Dim cmd As New SymeTra("EXEC pfImportAcCARArticlePriceConditionAddNewUpdateExists " &
                              "@AcStockID#s, @AcLocationID#s, @AcStockUOMID#s, @typeCondition#s, @validityStartDate#d, @validityEndDate#d, " &
                              "@signCondition#s, @conditionRate#s, @Amount#n, @Quantity#n, @AcCurrencyID#s, " &
                              "@mDate#d, @mDateOnly#t ")

                    cmd.SetParameter("AcStockID", vdr.Item("AcStockID").ToString, True)
                    cmd.SetParameter("AcLocationID", vdr.Item("AcLocationID").ToString, True)
                    cmd.SetParameter("AcStockUOMID", vdr.Item("AcStockUOMID").ToString, True)
                    cmd.SetParameter("typeCondition", vdr.Item("typeCondition").ToString, True)
                    ' Validity dates, like mDate and mDateOnly, must convert to DateTime; a DBNull
                    ' value throws and ends the save with False.
                    cmd.SetParameter("validityStartDate", Convert.ToDateTime(vdr.Item("validityStartDate")))
                    cmd.SetParameter("validityEndDate", Convert.ToDateTime(vdr.Item("validityEndDate")))
                    cmd.SetParameter("signCondition", vdr.Item("signCondition").ToString, True)
                    ' conditionRate is sent as text, while Amount and Quantity are converted to
                    ' Decimal.
                    cmd.SetParameter("conditionRate", vdr.Item("conditionRate").ToString, True)
                    ' Convert.ToDecimal throws on DBNull or non-numeric text, ending the save at
                    ' this row with earlier batches already executed.
                    cmd.SetParameter("Amount", Convert.ToDecimal(vdr.Item("Amount")))
                    cmd.SetParameter("Quantity", Convert.ToDecimal(vdr.Item("Quantity")))
                    cmd.SetParameter("AcCurrencyID", vdr.Item("AcCurrencyID").ToString, True)
                    cmd.SetParameter("mDate", Convert.ToDateTime(vdr.Item("mDate")))
                    cmd.SetParameter("mDateOnly", Convert.ToDateTime(vdr.Item("mDateOnly")))

                    ' One script line per price row, executed only when a batch fills or after the
                    ' loop.
                    sb.AppendLine(cmd.GenerateScript(False))

                    If i Mod BATCH_COMMIT_COUNT = 0 Then
                        fStatusSQL = New SqlCommand(sb.ToString, conn)
                        fStatusSQL.CommandType = CommandType.Text
                        fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                        fStatusSQL.ExecuteNonQuery()
                        sb.Length = 0
                    End If

                    i = i + 1
                Next

                'last remaining non batch count commit
                If sb.Length > 0 Then
                    ' Runs the remaining lines that did not fill a full batch.
                    fStatusSQL = New SqlCommand(sb.ToString, conn)
                    fStatusSQL.CommandType = CommandType.Text
                    fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                    fStatusSQL.ExecuteNonQuery()
                End If


                DoSaveToDatabase_AcCARArticlePriceCondition = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARArticlePriceCondition = False
            Finally
                conn.Close()
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Runs the parameterless stored procedure pfImportCARArticle_AcStockCompanyAddNewUpdateExists
    ''' once. Whatever it acts on must already be on the server, since nothing is sent from this
    ''' class.
    ''' </summary>
    Function DoSaveToDatabase_ApplyNewOrChanges_Articles(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_ApplyNewOrChanges_Articles = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                '#pfImportCARArticle_AcStockCompanyAddNewUpdateExists
                Dim fCommand As SqlCommand
                fCommand = New SqlCommand("pfImportCARArticle_AcStockCompanyAddNewUpdateExists", conn)
                fCommand.CommandType = CommandType.StoredProcedure
                ' Allows the procedure up to 10800 seconds, which is three hours, far more than
                ' the other procedure calls in this file.
                fCommand.CommandTimeout = 10800
                fCommand.ExecuteNonQuery()

                ' True means only that the procedure returned without raising an error; the
                ' affected row count is not checked.
                DoSaveToDatabase_ApplyNewOrChanges_Articles = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_ApplyNewOrChanges_Articles = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Runs pfImportCARSiteMaster_AcLocationAddNewUpdateExists once with no parameters and reports
    ''' success or the exception message.
    ''' </summary>
    Function DoSaveToDatabase_ApplyNewOrChanges_Site_Master(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_ApplyNewOrChanges_Site_Master = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                '#pfImportCARSiteMaster_AcLocationAddNewUpdateExists
                Dim fCommand As SqlCommand
                fCommand = New SqlCommand("pfImportCARSiteMaster_AcLocationAddNewUpdateExists", conn)
                fCommand.CommandType = CommandType.StoredProcedure
                ' The command may run for up to 1800 seconds, which is thirty minutes.
                fCommand.CommandTimeout = 1800
                fCommand.ExecuteNonQuery()

                DoSaveToDatabase_ApplyNewOrChanges_Site_Master = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_ApplyNewOrChanges_Site_Master = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Runs pfImportCARBrandMaster_AcStockBrandAddNewUpdateExists once with no parameters, with the
    ''' same thirty-minute limit and error reporting as the site call.
    ''' </summary>
    Function DoSaveToDatabase_ApplyNewOrChanges_Brand_Master(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_ApplyNewOrChanges_Brand_Master = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                '#pfImportCARBrandMaster_AcStockBrandAddNewUpdateExists
                Dim fCommand As SqlCommand
                fCommand = New SqlCommand("pfImportCARBrandMaster_AcStockBrandAddNewUpdateExists", conn)
                fCommand.CommandType = CommandType.StoredProcedure
                fCommand.CommandTimeout = 1800
                fCommand.ExecuteNonQuery()

                DoSaveToDatabase_ApplyNewOrChanges_Brand_Master = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_ApplyNewOrChanges_Brand_Master = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Runs pfImportCARCategoryMaster_AcStockCategoryAddNewUpdateExists once with no parameters; a
    ''' timeout or procedure error is returned as False with its message.
    ''' </summary>
    Function DoSaveToDatabase_ApplyNewOrChanges_Category_Master(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_ApplyNewOrChanges_Category_Master = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                '#pfImportCARCategoryMaster_AcStockCategoryAddNewUpdateExists
                Dim fCommand As SqlCommand
                fCommand = New SqlCommand("pfImportCARCategoryMaster_AcStockCategoryAddNewUpdateExists", conn)
                fCommand.CommandType = CommandType.StoredProcedure
                fCommand.CommandTimeout = 1800
                fCommand.ExecuteNonQuery()

                DoSaveToDatabase_ApplyNewOrChanges_Category_Master = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_ApplyNewOrChanges_Category_Master = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Empties AcCARPromoHeaderBulk and bulk-copies all of FdtAcCARPromoHeaderBulk into it in one
    ''' SqlBulkCopy call, instead of sending a script per row.
    ''' </summary>
    Function DoSaveToDatabase_AcCARPromoHeaderBulk(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARPromoHeaderBulk = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim fStatusSQL As SqlCommand

                ' AcceptChanges removes rows marked deleted from the DataTable before it is
                ' copied.
                FdtAcCARPromoHeaderBulk.AcceptChanges()

                ' The batch size equals the row count, so the whole table goes as one batch; 3000
                ' rows means one batch of 3000.
                Dim batchSize As Integer = FdtAcCARPromoHeaderBulk.Rows.Count
                ' SqlBulkCopy rejects a negative batch size, and an empty table would give zero;
                ' the fallback gives a positive size, and with no rows WriteToServer copies
                ' nothing, leaving the table empty after the truncate.
                If batchSize = 0 Then
                    batchSize = BATCH_COMMIT_COUNT
                End If

                '#trunc
                fStatusSQL = New SqlCommand("TRUNCATE TABLE AcCARPromoHeaderBulk", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                ' The truncate is committed before the copy starts, so a failed copy leaves the
                ' table empty or partly filled.
                fStatusSQL.ExecuteNonQuery()

                ' No column mappings are set, so SqlBulkCopy matches columns by position; the
                ' DataTable's column order must match the destination table's.
                Dim myBulk As New SqlClient.SqlBulkCopy(conn)
                myBulk.DestinationTableName = "AcCARPromoHeaderBulk"
                myBulk.BulkCopyTimeout = COMMAND_TIME_OUT
                myBulk.BatchSize = batchSize
                ' Rows that fail type or constraint checks on the server raise an exception here,
                ' which the Catch below reports.
                myBulk.WriteToServer(FdtAcCARPromoHeaderBulk)
                myBulk.Close()

                DoSaveToDatabase_AcCARPromoHeaderBulk = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARPromoHeaderBulk = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Empties AcCARPromoHeaderDelta and bulk-copies FdtAcCARPromoHeaderDelta into it, in the same
    ''' steps as the header bulk save.
    ''' </summary>
    Function DoSaveToDatabase_AcCARPromoHeaderDelta(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARPromoHeaderDelta = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim fStatusSQL As SqlCommand

                FdtAcCARPromoHeaderDelta.AcceptChanges()

                ' One batch for the whole table; an empty table falls back to BATCH_COMMIT_COUNT
                ' so the size stays positive.
                Dim batchSize As Integer = FdtAcCARPromoHeaderDelta.Rows.Count
                If batchSize = 0 Then
                    batchSize = BATCH_COMMIT_COUNT
                End If

                '#trunc
                fStatusSQL = New SqlCommand("TRUNCATE TABLE AcCARPromoHeaderDelta", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                fStatusSQL.ExecuteNonQuery()

                ' Columns are matched by position, so FdtAcCARPromoHeaderDelta must list its
                ' columns in the destination table's order.
                Dim myBulk As New SqlClient.SqlBulkCopy(conn)
                myBulk.DestinationTableName = "AcCARPromoHeaderDelta"
                myBulk.BulkCopyTimeout = COMMAND_TIME_OUT
                myBulk.BatchSize = batchSize
                myBulk.WriteToServer(FdtAcCARPromoHeaderDelta)
                myBulk.Close()

                DoSaveToDatabase_AcCARPromoHeaderDelta = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARPromoHeaderDelta = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Replaces the AcCARArticleLocationBalance rows of one location: it deletes that location's
    ''' rows, then bulk-copies FdtAcCARArticleLocationBalance.
    ''' </summary>
    Function DoSaveToDatabase_AcCARArticleLocationBalance(ByVal paramAcLocationID As String, ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARArticleLocationBalance = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim fStatusSQL As SqlCommand

                FdtAcCARArticleLocationBalance.AcceptChanges()

                ' The whole DataTable goes in one batch, with BATCH_COMMIT_COUNT used only when it
                ' is empty.
                Dim batchSize As Integer = FdtAcCARArticleLocationBalance.Rows.Count
                If batchSize = 0 Then
                    batchSize = BATCH_COMMIT_COUNT
                End If

                ' Only rows whose AcLocationID equals paramAcLocationID are deleted; other
                ' locations' balances stay in place.
                fStatusSQL = New SqlCommand("DELETE AcCARArticleLocationBalance WHERE AcLocationID = @AcLocationID", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.Parameters.AddWithValue("AcLocationID", paramAcLocationID)
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                fStatusSQL.ExecuteNonQuery()


                Dim myBulk As New SqlClient.SqlBulkCopy(conn)
                myBulk.DestinationTableName = "AcCARArticleLocationBalance"
                myBulk.BulkCopyTimeout = COMMAND_TIME_OUT
                myBulk.BatchSize = batchSize
                ' Every row in the DataTable is inserted, whatever its AcLocationID, so rows for
                ' any other location would be added next to that location's existing rows.
                myBulk.WriteToServer(FdtAcCARArticleLocationBalance)
                myBulk.Close()

                DoSaveToDatabase_AcCARArticleLocationBalance = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARArticleLocationBalance = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Replaces one location's rows in AcCARArticleLocationBalanceDelta, deleting them and then
    ''' bulk-copying FdtAcCARArticleLocationBalanceDelta.
    ''' </summary>
    Function DoSaveToDatabase_AcCARArticleLocationBalanceDelta(ByVal paramAcLocationID As String, ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARArticleLocationBalanceDelta = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim fStatusSQL As SqlCommand

                FdtAcCARArticleLocationBalanceDelta.AcceptChanges()

                Dim batchSize As Integer = FdtAcCARArticleLocationBalanceDelta.Rows.Count
                If batchSize = 0 Then
                    batchSize = BATCH_COMMIT_COUNT
                End If

                '#trunc
                fStatusSQL = New SqlCommand("DELETE AcCARArticleLocationBalanceDelta WHERE AcLocationID = @AcLocationID", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.Parameters.AddWithValue("AcLocationID", paramAcLocationID)
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                fStatusSQL.ExecuteNonQuery()

                ' The copy inserts the whole DataTable without filtering by location, matching
                ' columns by position.
                Dim myBulk As New SqlClient.SqlBulkCopy(conn)
                myBulk.DestinationTableName = "AcCARArticleLocationBalanceDelta"
                myBulk.BulkCopyTimeout = COMMAND_TIME_OUT
                myBulk.BatchSize = batchSize
                myBulk.WriteToServer(FdtAcCARArticleLocationBalanceDelta)
                myBulk.Close()

                DoSaveToDatabase_AcCARArticleLocationBalanceDelta = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARArticleLocationBalanceDelta = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Replaces one location's rows in AcCARArticleMAP, deleting them by AcLocationID and then
    ''' bulk-copying FdtAcCARArticleMAP.
    ''' </summary>
    Function DoSaveToDatabase_AcCARArticleMAP(ByVal paramAcLocationID As String, ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARArticleMAP = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim fStatusSQL As SqlCommand

                FdtAcCARArticleMAP.AcceptChanges()

                Dim batchSize As Integer = FdtAcCARArticleMAP.Rows.Count
                If batchSize = 0 Then
                    batchSize = BATCH_COMMIT_COUNT
                End If

                '#trunc
                fStatusSQL = New SqlCommand("DELETE AcCARArticleMAP WHERE AcLocationID = @AcLocationID", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.Parameters.AddWithValue("AcLocationID", paramAcLocationID)
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                fStatusSQL.ExecuteNonQuery()

                Dim myBulk As New SqlClient.SqlBulkCopy(conn)
                myBulk.DestinationTableName = "AcCARArticleMAP"
                ' This copy has a fixed 600-second timeout, ten minutes, instead of
                ' COMMAND_TIME_OUT as the other copies use.
                myBulk.BulkCopyTimeout = 600
                myBulk.BatchSize = batchSize
                ' Rows for any location in FdtAcCARArticleMAP are inserted, with columns matched
                ' by position.
                myBulk.WriteToServer(FdtAcCARArticleMAP)
                myBulk.Close()

                DoSaveToDatabase_AcCARArticleMAP = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARArticleMAP = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Replaces one location's rows in AcCARArticleMAPDelta, deleting them and then bulk-copying
    ''' FdtAcCARArticleMAPDelta.
    ''' </summary>
    Function DoSaveToDatabase_AcCARArticleMAPDelta(ByVal paramAcLocationID As String, ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARArticleMAPDelta = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim fStatusSQL As SqlCommand

                FdtAcCARArticleMAPDelta.AcceptChanges()

                Dim batchSize As Integer = FdtAcCARArticleMAPDelta.Rows.Count
                If batchSize = 0 Then
                    batchSize = BATCH_COMMIT_COUNT
                End If

                '#trunc
                fStatusSQL = New SqlCommand("DELETE AcCARArticleMAPDelta WHERE AcLocationID = @AcLocationID", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.Parameters.AddWithValue("AcLocationID", paramAcLocationID)
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                fStatusSQL.ExecuteNonQuery()

                ' As in the other bulk saves, the DataTable's column order must match
                ' AcCARArticleMAPDelta.
                Dim myBulk As New SqlClient.SqlBulkCopy(conn)
                myBulk.DestinationTableName = "AcCARArticleMAPDelta"
                myBulk.BulkCopyTimeout = COMMAND_TIME_OUT
                myBulk.BatchSize = batchSize
                myBulk.WriteToServer(FdtAcCARArticleMAPDelta)
                myBulk.Close()

                DoSaveToDatabase_AcCARArticleMAPDelta = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARArticleMAPDelta = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Empties AcCARPromoBuyItemsBulk and bulk-copies FdtAcCARPromoBuyItemsBulk into it as one
    ''' batch.
    ''' </summary>
    Function DoSaveToDatabase_AcCARPromoBuyItemsBulk(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARPromoBuyItemsBulk = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim fStatusSQL As SqlCommand

                FdtAcCARPromoBuyItemsBulk.AcceptChanges()

                ' The row count sets the batch size, so every row is sent in a single batch.
                Dim batchSize As Integer = FdtAcCARPromoBuyItemsBulk.Rows.Count
                If batchSize = 0 Then
                    batchSize = BATCH_COMMIT_COUNT
                End If

                '#trunc
                fStatusSQL = New SqlCommand("TRUNCATE TABLE AcCARPromoBuyItemsBulk", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                ' The whole table is emptied, not one promotion's rows, so it holds only this
                ' DataTable's contents afterwards.
                fStatusSQL.ExecuteNonQuery()

                Dim myBulk As New SqlClient.SqlBulkCopy(conn)
                myBulk.DestinationTableName = "AcCARPromoBuyItemsBulk"
                myBulk.BulkCopyTimeout = COMMAND_TIME_OUT
                myBulk.BatchSize = batchSize
                myBulk.WriteToServer(FdtAcCARPromoBuyItemsBulk)
                myBulk.Close()

                DoSaveToDatabase_AcCARPromoBuyItemsBulk = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARPromoBuyItemsBulk = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Empties AcCARPromoGetItemsBulk and bulk-copies FdtAcCARPromoGetItemsBulk into it, in the
    ''' same steps as the buy-items save.
    ''' </summary>
    Function DoSaveToDatabase_AcCARPromoGetItemsBulk(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARPromoGetItemsBulk = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim fStatusSQL As SqlCommand

                FdtAcCARPromoGetItemsBulk.AcceptChanges()

                Dim batchSize As Integer = FdtAcCARPromoGetItemsBulk.Rows.Count
                If batchSize = 0 Then
                    batchSize = BATCH_COMMIT_COUNT
                End If

                '#trunc
                fStatusSQL = New SqlCommand("TRUNCATE TABLE AcCARPromoGetItemsBulk", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                ' The truncate is committed on its own, so a copy failure below leaves the table
                ' empty or partly loaded.
                fStatusSQL.ExecuteNonQuery()

                Dim myBulk As New SqlClient.SqlBulkCopy(conn)
                myBulk.DestinationTableName = "AcCARPromoGetItemsBulk"
                myBulk.BulkCopyTimeout = COMMAND_TIME_OUT
                myBulk.BatchSize = batchSize
                ' Columns are matched by position, since no column mappings are defined.
                myBulk.WriteToServer(FdtAcCARPromoGetItemsBulk)
                myBulk.Close()

                DoSaveToDatabase_AcCARPromoGetItemsBulk = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARPromoGetItemsBulk = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Empties AcCARPromoBuyItemsDelta and bulk-copies FdtAcCARPromoBuyItemsDelta into it as one
    ''' batch, returning False with the message on any error.
    ''' </summary>
    Function DoSaveToDatabase_AcCARPromoBuyItemsDelta(ByRef paramErrorLog As String) As Boolean
        DoSaveToDatabase_AcCARPromoBuyItemsDelta = False
        Using conn As SqlConnection = New SqlConnection(FDBConnectionString)
            Try
                conn.Open()
                Dim sb As New System.Text.StringBuilder
                Dim fStatusSQL As SqlCommand

                FdtAcCARPromoBuyItemsDelta.AcceptChanges()

                ' An empty DataTable falls back to BATCH_COMMIT_COUNT, so SqlBulkCopy never gets a
                ' batch size of zero.
                Dim batchSize As Integer = FdtAcCARPromoBuyItemsDelta.Rows.Count
                If batchSize = 0 Then
                    batchSize = BATCH_COMMIT_COUNT
                End If

                '#trunc
                fStatusSQL = New SqlCommand("TRUNCATE TABLE AcCARPromoBuyItemsDelta", conn)
                fStatusSQL.CommandType = CommandType.Text
                fStatusSQL.CommandTimeout = COMMAND_TIME_OUT
                fStatusSQL.ExecuteNonQuery()

                Dim myBulk As New SqlClient.SqlBulkCopy(conn)
                myBulk.DestinationTableName = "AcCARPromoBuyItemsDelta"
                myBulk.BulkCopyTimeout = COMMAND_TIME_OUT
                myBulk.BatchSize = batchSize
                ' The copy sends every current row, after AcceptChanges has removed those marked
                ' deleted.
                myBulk.WriteToServer(FdtAcCARPromoBuyItemsDelta)
                myBulk.Close()

                DoSaveToDatabase_AcCARPromoBuyItemsDelta = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                DoSaveToDatabase_AcCARPromoBuyItemsDelta = False
            Finally
                conn.Close()
            End Try
        End Using
    End Function
End Class

' Imports semicolon-separated stock transfer files (*.ibtc) from the import folder into the
' database, one document per file. DoSyncData reads each file line by line: the first line gives
' the document header, and every line, the first included, gives one detail item. Each value is
' checked against the database through lookups on one shared connection. Accepted lines become
' EXEC script text held in a buffer, and only when the whole file passes do the header procedure,
' the buffered detail script and the posting procedure run in one transaction. A failed file is
' logged with its errors and moved with the Err status, and a saved file is moved with the
' Processed status.
Imports System.Data.SqlClient

Imports System.Configuration ' Add reference to System.Configuration Assembly
Imports RestClient
Imports CsvHelper
Imports System.IO

''' <summary>
''' The connection and transaction fields are shared by DoSyncData and every lookup and save method,
''' so those methods only work while DoSyncData has the connection open.
''' </summary>
Public Class WMSBCSTaskRun_Import_Stock_Transfer_Ibtc
    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Sent as the TransferType argument of every detail procedure call.
    ''' </summary>
    Private Const TransferType As String = "IBTC"
    ''' <summary>
    ''' Replaced by a new connection at the start of each DoSyncData run, so the instance created
    ''' here is never opened.
    ''' </summary>
    Private myConnection As New System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' Assigned by BeginTransaction just before a file is saved. AddToDocumentMaster reads it, so
    ''' it must be set before that call.
    ''' </summary>
    Private myTransaction As SqlTransaction
    ''' <summary>
    ''' Default header procedure name. DoSyncData passes it to GetWMSTaskStoredProcName and stores
    ''' the returned name back here.
    ''' </summary>
    Private strStoreProcName_MasterData As String = "pfWMSBCSImportStockTransferM"
    ''' <summary>
    ''' Default detail procedure name, resolved the same way and then written into the EXEC text of
    ''' every detail line.
    ''' </summary>
    Private strStoreProcName_DetailData As String = "pfWMSBCSImportStockTransferD"

    ''' <summary>
    ''' Adds nothing to the base run.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    '--------------------------------------------------------------------------------------------
    ' Initialization
    '--------------------------------------------------------------------------------------------

    Public Sub New()
        MyBase.New

        ' This task ID is passed, as text, to GetWMSTaskStoredProcName in DoSyncData to find this
        ' task's procedure names.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSFER_IBTC

    End Sub


    '--------------------------------------------------------------------------------------------
    ' Main Sync Process
    '--------------------------------------------------------------------------------------------
    Protected Overrides Sub DoSyncData()
        Dim strParamName As String
        Dim strParamCode As String

        MyBase.DoSyncData()

        ' One connection serves every file in this run. All the lookups and saves go through
        ' it, and it is closed after the last file or when a file throws.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        ' The two parameter names choose which configured procedure replaces each default name.
        strParamName = "MasterData"
        strParamCode = "DetailData"

        strStoreProcName_MasterData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strParamName, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strParamCode, strStoreProcName_DetailData)

        ' Only files directly in ImportPath with the .ibtc extension are read, and each file is
        ' handled as one transfer document.
        Dim lstFileList As String() = Directory.GetFiles(ImportPath, "*.ibtc", SearchOption.TopDirectoryOnly)  'add reference to System.IO

        ' With no files, one task log entry is still written, with an empty file name and a count
        ' of zero.
        If lstFileList.Length = 0 Then
            AddToTaskLog(String.Empty, lstFileList.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If

        For Each tmpFileName As String In lstFileList
            ' Marks where this file's messages begin in the shared error log, so only those are
            ' copied into this file's log entry. For example, with 120 characters before the file
            ' and 180 after, characters 120 to 179 are logged.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length

            Dim hasError As Boolean = False
            Dim myOutput As New System.Text.StringBuilder
            SetProgressText("Import Stock Transfer...")

            Dim intRunningNo As Integer = 0
            ' Blank lines are counted too, and the bar steps once per line read, so it reaches its
            ' maximum at the end of the file.
            Dim intTotalCount As Integer = File.ReadAllLines(tmpFileName).Length

            pbarMaster.Properties.Maximum = intTotalCount
            pbarMaster.Position = 0

            ' The Finally below disposes the reader even when a line throws. The failure and
            ' success paths also call Dispose, and disposing a StreamReader a second time is
            ' allowed.
            Dim myFileReader As New StreamReader(tmpFileName, System.Text.Encoding.UTF8)
            Try
            Dim tmpLine As String
            ' RowCount stays 1 until the first line is accepted and then rises with each accepted
            ' line, so RowCount = 1 marks the header line. Blank lines before the header are
            ' skipped without a count, but after it they still add one.
            Dim RowCount As Integer = 1

            tmpLine = myFileReader.ReadLine()

            ' One header object per file. Its TotalCost and TotalPrice collect the sums over all
            ' accepted lines.
            Dim myStockTransferM As New AcStockTransferM_IBTC

            Do Until tmpLine Is Nothing
                intRunningNo = intRunningNo + 1
                SetProgressText(String.Format("Import Stock Transfer [{0} / {1}]...", intRunningNo.ToString(), intTotalCount.ToString()))
                pbarMaster.Position += 1

                ' Lets the UI repaint the progress text and bar while a long file is read.
                Application.DoEvents()

                If tmpLine = String.Empty Then
                    If RowCount <> 1 Then
                        RowCount = RowCount + 1
                    End If
                    tmpLine = myFileReader.ReadLine()
                    Continue Do
                End If

                ' Fields are split on every semicolon with no quoting, so a semicolon inside a
                ' value shifts all later fields.
                Dim tmpArray As String() = tmpLine.Split(";")

                ' A first line whose first field is not TRANSFER (in any case) ends reading of
                ' this file. A later line of another document type fails the file.
                If tmpArray(0).ToString.ToUpper <> "TRANSFER" Then
                    ' Leaving here keeps myOutput empty, so the file is not saved, logged or moved
                    ' and stays in the import folder.
                    If RowCount = 1 Then Exit Do
                    hasError = True
                    Me.SyncStatus = SyncStatusEnum.Failed
                    Me.SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", tmpArray(0).ToString))
                End If

                ' Header fields run up to index 18, so the first line needs at least 19
                ' fields. Later lines are read only up to index 13. A shorter line fails the
                ' file instead of throwing.
                If tmpArray.Length < If(RowCount = 1, 19, 14) Then
                    hasError = True
                    Me.SyncStatus = SyncStatusEnum.Failed
                    Me.SyncErrorLog.AppendLine(String.Format("Incorrect number of fields: {0}", tmpArray.Length))
                ElseIf RowCount = 1 Then
                    With myStockTransferM
                        .DocumentType = tmpArray(0).ToString
                        .OrderType = tmpArray(1).ToString
                        .ReceiptNo = tmpArray(2).ToString
                        .HostHeaderNo = tmpArray(3).ToString
                        .CompanyCode = tmpArray(4).ToString
                        ' The date must be exactly year, month, day, hour, minute and second
                        ' digits with no separators. Any other text fails the file.
                        If Not DateTime.TryParseExact(tmpArray(5).ToString, "yyyyMMddHHmmss",
                              System.Globalization.CultureInfo.CurrentCulture,
                              System.Globalization.DateTimeStyles.None,
                              .GRNConfirmDt) Then
                            .GRNConfirmDt = New Date(1899, 1, 1)
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("{0} : {1}", "Incorrect Date format", tmpArray(5).ToString))
                        End If
                        .VendorCode = tmpArray(6).ToString
                        .ToLoc = tmpArray(7).ToString
                        .SpecialInstruction = tmpArray(8).ToString
                        ' Fields 9 to 13 are skipped here because they are this line's own detail
                        ' values, read below.
                        .UserDef1 = tmpArray(14).ToString
                        .UserDef2 = tmpArray(15).ToString
                        .UserDef3 = tmpArray(16).ToString
                        .UserDef4 = tmpArray(17).ToString
                        .UserDef5 = tmpArray(18).ToString
                        ' Totals start at zero and grow with each accepted line.
                        .TotalCost = 0
                        .TotalPrice = 0
                        .FileName = Path.GetFileNameWithoutExtension(tmpFileName)
                        .UserID = "PROCESS MANAGER"
                        ' When import is limited by company code, a file for another company stops
                        ' here before anything is buffered, so it is left unsaved, unlogged and in
                        ' place.
                        If IsImportFileByWMSCompanyCode = "Y" Then
                            If .CompanyCode <> WMSCompanyCode Then Exit Do
                        End If

                        ' These checks do not stop at the first failure. Each adds its own
                        ' message, so one log entry can list several header problems.
                        If .ReceiptNo.Length > 20 Then
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                        End If

                        ' A document number already present in AcStockTransferM fails the file,
                        ' and so does a failed lookup, since IsRecordExist returns True on error.
                        If IsRecordExist(.ReceiptNo) Then
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Document {0} already exist", .ReceiptNo))
                        End If

                        ' ToLoc is checked by both IsWarehouseExist and IsLocationExist, while
                        ' VendorCode is checked only by IsLocationExist.
                        If Not IsWarehouseExist(.ToLoc) Then
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("To Location {0} does not exist in WMS Location", .ToLoc))
                        End If

                        If Not IsLocationExist(.VendorCode) Then
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Ship From Location {0} does not exist", .VendorCode))
                        End If

                        If Not IsLocationExist(.ToLoc) Then
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Ship To Location {0} does not exist", .ToLoc))
                        End If

                        ' HostHeaderNo must name an AcStockTransitM row, and the detail checks
                        ' below look up that document's lines in AcStockTransitD.
                        If Not IsTransitExist(.HostHeaderNo) Then
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Stock Transit {0} does not exist", .HostHeaderNo))
                        End If

                    End With
                End If


                ' Any error so far, header errors included, goes to the Else branch, which logs
                ' and fails the file without reading further lines.
                If Not hasError Then

                    Dim myStockTransferD As New AcStockTransferD_IBTC
                    With myStockTransferD
                        ' Every detail line takes the header's date.
                        .GRNConfirmDt = myStockTransferM.GRNConfirmDt
                        ' The quantity is parsed with the current culture. A non-numeric item
                        ' number or quantity fails the file.
                        Try
                        .HostDetailNo = tmpArray(9).ToString
                        .SKU = tmpArray(10).ToString
                        .Fullname = tmpArray(11).ToString
                        .ReceivedQty = Convert.ToDecimal(tmpArray(12).ToString)
                        Catch ex As Exception
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Incorrect line format: {0}", ex.Message))
                            myOutput.Clear()
                            AddToTaskLog(tmpFileName, intTotalCount, intRunningNo, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), tmpLine), File.ReadAllText(tmpFileName))
                            myFileReader.Dispose()
                            MoveFile(tmpFileName, TaskStatus.Err)
                            Exit Do
                        End Try
                        .UOM = tmpArray(13).ToString
                        .AcCompanyID = AcCompanyID
                        .UserID = "PROCESS MANAGER"

                        ' On the first line these comparisons always match, because the header was
                        ' just filled from the same fields. On later lines they catch a line that
                        ' belongs to another document.
                        If tmpArray(0).ToString = myStockTransferM.DocumentType Then
                            .DocumentType = myStockTransferM.DocumentType
                        Else
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", tmpArray(0).ToString))
                        End If

                        If tmpArray(2).ToString = myStockTransferM.ReceiptNo Then
                            .ReceiptNo = myStockTransferM.ReceiptNo
                        Else
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Incorrect Document No: {0}", tmpArray(2).ToString))
                        End If

                        If tmpArray(3).ToString = myStockTransferM.HostHeaderNo Then
                            .HostHeaderNo = myStockTransferM.HostHeaderNo
                        Else
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Incorrect HostHeaderNo: {0}", tmpArray(3).ToString))
                        End If

                        If tmpArray(4).ToString = myStockTransferM.CompanyCode Then
                            .CompanyCode = myStockTransferM.CompanyCode
                        Else
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Incorrect Company Code: {0}", tmpArray(4).ToString))
                        End If

                        ' The stock and UOM must exist and match the transit line with the same
                        ' item number, and CheckBalanceQuantity must accept the quantity for that
                        ' line.
                        If Not IsStockExist(.SKU, .UOM) Then
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Stock ID {0} not found", .SKU))
                        End If

                        If Not CheckSameStock(.HostHeaderNo, .HostDetailNo, .SKU, .UOM) Then
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Stock ID {0} and UOM {1} does not match in Stock Transit Document {2} in Item No {3}", .SKU, .UOM, .HostHeaderNo, .HostDetailNo))
                        End If

                        If Not CheckBalanceQuantity("Stock Transit", .HostHeaderNo, .HostDetailNo, .ReceivedQty) Then
                            hasError = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine(String.Format("Item Quantity exceeded Balance Quantity in Stock Transit Document {0}, Item No {1}", .HostHeaderNo, .HostDetailNo))
                        End If

                        ' Each product is rounded before it is summed. For example, a cost of 2.5
                        ' with quantity 4 adds DoRoundOffPrice(10). Totals grow even on a failing
                        ' line, but such a line fails the whole file, so only a fully accepted
                        ' file's totals are saved.
                        myStockTransferM.TotalCost = myStockTransferM.TotalCost + DoRoundOffPrice(GetStockCost(.SKU, .UOM) * .ReceivedQty)

                        ' The price comes from the matching transit line, or 0 when no line
                        ' matches.
                        myStockTransferM.TotalPrice = myStockTransferM.TotalPrice + DoRoundOffPrice(GetMatchingItemPrice(.HostHeaderNo, .HostDetailNo, .SKU, .UOM) * .ReceivedQty)

                        ' An accepted line is only buffered as script text here. Nothing reaches
                        ' the database until the whole file has passed.
                        If Not hasError Then
                            Dim myCommand = New SymeTra(String.Format("EXEC [{0}] @TransferType#s, @DocumentNo#s, @HostHeaderNo#s, @CompanyCode#s, @ItemNo#n, @SKU#s, @Fullname#s, @ItemQuantity#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData))
                            With myStockTransferD
                                myCommand.SetParameter("TransferType", TransferType, True)
                                myCommand.SetParameter("DocumentNo", .ReceiptNo, True)
                                myCommand.SetParameter("HostHeaderNo", .HostHeaderNo, True)
                                myCommand.SetParameter("CompanyCode", .CompanyCode, True)
                                myCommand.SetParameter("ItemNo", .HostDetailNo)
                                myCommand.SetParameter("SKU", .SKU, True)
                                myCommand.SetParameter("Fullname", .Fullname, True)
                                myCommand.SetParameter("ItemQuantity", .ReceivedQty)
                                myCommand.SetParameter("UOM", .UOM, True)
                                myCommand.SetParameter("AcCompanyID", .AcCompanyID, True)
                                myCommand.SetParameter("AcUserID", .UserID, True)
                            End With

                            ' GenerateScript turns the command into one EXEC statement with the
                            ' values written into the text. The statements collect in myOutput and
                            ' run later as one batch.
                            myOutput.AppendLine(myCommand.GenerateScript(False))

                            ' RowCount advances only here, after a line is accepted.
                            RowCount = RowCount + 1
                            tmpLine = myFileReader.ReadLine

                            Continue Do
                        End If
                    End With

                    ' Reached when a detail check failed. The lines buffered for this file are
                    ' thrown away and the file is failed.
                    myOutput.Clear()
                    ' The log entry gets this file's errors, the failing line and the full
                    ' file text.
                    AddToTaskLog(tmpFileName, intTotalCount, intRunningNo, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), tmpLine), File.ReadAllText(tmpFileName))
                    myFileReader.Dispose()
                    MoveFile(tmpFileName, TaskStatus.Err)
                    Exit Do

                Else

                    ' A failure in the field count or header checks ends here, with the same log
                    ' entry and Err move as a detail failure.
                    AddToTaskLog(tmpFileName, intTotalCount, intRunningNo, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), tmpLine), File.ReadAllText(tmpFileName))
                    myFileReader.Dispose()
                    MoveFile(tmpFileName, TaskStatus.Err)

                    Exit Do
                End If

            Loop


            ' myOutput is empty when reading stopped at a non-TRANSFER first line or at the
            ' company code filter, or when the file had only blank lines. Such files are not saved
            ' here.
            If Not hasError AndAlso myOutput.Length > 0 Then
                SetProgressText(String.Format("Saving Document {0} ...", myStockTransferM.ReceiptNo))

                Application.DoEvents()

                'Import Stock Transfer into Stock Transit Document
                myTransaction = myConnection.BeginTransaction()
                AddToDocumentMaster(myStockTransferM)

                ' All buffered detail EXEC statements run as one text batch, after the header
                ' procedure and inside the same transaction.
                Dim myInsertDetailCommand As New SqlClient.SqlCommand(myOutput.ToString, myConnection)
                myInsertDetailCommand.CommandType = CommandType.Text
                myInsertDetailCommand.Transaction = myTransaction
                myInsertDetailCommand.CommandTimeout = 600
                myInsertDetailCommand.ExecuteNonQuery()

                Dim myStockCommand As New System.Text.StringBuilder
                ' Posting runs last, once the header and all detail lines are written, and it is
                ' also built as script text.
                Dim aCommand = New SymeTra("EXEC dbo.pfPostStockTransfer @DocumentNo#s")

                aCommand.SetParameter("DocumentNo", myStockTransferM.ReceiptNo, True)

                myStockCommand.AppendLine(aCommand.GenerateScript(False))

                Dim myInsertCopyCommand As New SqlClient.SqlCommand(myStockCommand.ToString, myConnection)
                myInsertCopyCommand.CommandType = CommandType.Text
                myInsertCopyCommand.CommandTimeout = 600
                myInsertCopyCommand.Transaction = myTransaction
                myInsertCopyCommand.ExecuteNonQuery()
                myTransaction.Commit()

                ' The success log and the Processed move come only after the commit, so a file
                ' whose save throws stays in the import folder.
                AddToTaskLog(tmpFileName, intTotalCount, intRunningNo, 0, String.Empty, File.ReadAllText(tmpFileName))

                myFileReader.Dispose()

                MoveFile(tmpFileName, TaskStatus.Processed)

            End If
            Finally
                myFileReader.Dispose()
            End Try
        Next

        Finally
        ' Closes the shared connection whether the loop ended normally or through an exception.
        myConnection.Close()
        End Try
        ' The bar is set to full even when a file stopped partway.
        pbarMaster.Position = pbarMaster.Properties.Maximum

    End Sub

    ''' <summary>
    ''' Looks for a transfer header with this document number. Any exception is swallowed and the
    ''' starting value True is returned, so a failed lookup fails the file as a duplicate.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String) As Boolean
        Dim retVal As Boolean = True

        Try
            ' The value is sent as a SQL parameter. The query runs on the shared connection with
            ' no transaction, because it is called before BeginTransaction.
            Using daSource As New SqlClient.SqlDataAdapter("SELECT 1 AS Result FROM AcStockTransferM WHERE AcStockTransferMID = @AcStockTransferMID",
                                                    myConnection)
                daSource.SelectCommand.CommandType = CommandType.Text

                daSource.SelectCommand.Parameters.AddWithValue("@AcStockTransferMID", paramDocNum)
                Dim dtSource As New DataTable
                daSource.Fill(dtSource)

                If dtSource.Rows.Count = 0 Then
                    retVal = False
                End If
            End Using
        Catch ex As Exception

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Checks that the stock transit header named by HostHeaderNo exists. As in IsRecordExist, any
    ''' exception is swallowed and True is returned.
    ''' </summary>
    Private Function IsTransitExist(ByVal paramDocNum As String) As Boolean
        Dim retVal As Boolean = True

        Try
            Using daSource As New SqlClient.SqlDataAdapter("SELECT 1 AS Result FROM AcStockTransitM WHERE AcStockTransitMID = @AcStockTransitMID",
                                                    myConnection)
                daSource.SelectCommand.CommandType = CommandType.Text

                daSource.SelectCommand.Parameters.AddWithValue("@AcStockTransitMID", paramDocNum)
                Dim dtSource As New DataTable
                daSource.Fill(dtSource)

                If dtSource.Rows.Count = 0 Then
                    retVal = False
                End If
            End Using
        Catch ex As Exception

        End Try

        Return retVal

    End Function

    ''' <summary>
    ''' Returns True when at least one AcStockTransitD line of the given document and item number
    ''' has this stock ID and UOM for the current company. Unlike the two lookups above it has no
    ''' Try, so a query error propagates out of DoSyncData.
    ''' </summary>
    Private Function CheckSameStock(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Boolean
        Dim retVal As Boolean = True

        ' GenerateScript builds the final SQL text from these placeholders and values, and the
        ' text is run as a plain query.
        Dim aCommand = New SymeTra("SELECT 1 AS Result FROM AcStockTransitD WHERE AcStockTransitMID = @DocumentNo#s AND ItemNo = @ItemNo#n" &
                                      " AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")

        aCommand.SetParameter("DocumentNo", paramDocNum, True)
        aCommand.SetParameter("ItemNo", paramLineNum)
        aCommand.SetParameter("AcStockID", paramStockID, True)
        aCommand.SetParameter("AcStockUOMID", paramUOMID, True)
        aCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim strSQLQuery = aCommand.GenerateScript(False)

        Using daSource As New SqlClient.SqlDataAdapter(strSQLQuery, myConnection)
            daSource.SelectCommand.CommandType = CommandType.Text
            Dim dtSource As New DataTable
            daSource.Fill(dtSource)

            If dtSource.Rows.Count = 0 Then
                retVal = False
            End If
        End Using

        Return retVal
    End Function

    ''' <summary>
    ''' Returns the unit price of the matching transit line, with NULL read as 0. No match gives 0,
    ''' and when several rows match the last one read wins.
    ''' </summary>
    Private Function GetMatchingItemPrice(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Decimal
        Dim retVal As Decimal = 0.0

        Dim aCommand = New SymeTra("SELECT ISNULL(ItemUnitPrice,0) AS ItemUnitPrice FROM AcStockTransitD WHERE AcStockTransitMID = @DocumentNo#s AND ItemNo = @ItemNo#n" &
                                      " AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")

        aCommand.SetParameter("DocumentNo", paramDocNum, True)
        aCommand.SetParameter("ItemNo", paramLineNum)
        aCommand.SetParameter("AcStockID", paramStockID, True)
        aCommand.SetParameter("AcStockUOMID", paramUOMID, True)
        aCommand.SetParameter("AcCompanyID", AcCompanyID, True)

        Dim strSQLQuery = aCommand.GenerateScript(False)

        Using daSource As New SqlClient.SqlDataAdapter(strSQLQuery, myConnection)
            daSource.SelectCommand.CommandType = CommandType.Text
            Dim dtSource As New DataTable
            daSource.Fill(dtSource)

            For Each drSource As DataRow In dtSource.Rows
                retVal = drSource.Item("ItemUnitPrice")
            Next
        End Using

        Return retVal
    End Function


    '--------------------------------------------------------------------------------------------
    ' Get Master Data and put into Document Table
    '--------------------------------------------------------------------------------------------
    Private Sub AddToDocumentMaster(ByVal paramStockTransferM As AcStockTransferM_IBTC)
        Dim myCommand As New SqlClient.SqlCommand(strStoreProcName_MasterData, myConnection)
        myCommand.CommandType = CommandType.StoredProcedure
        myCommand.CommandTimeout = 600
        myCommand.Transaction = myTransaction

        With paramStockTransferM
            myCommand.Parameters.AddWithValue("DocumentNo", .ReceiptNo)
            ' WarehouseCode and CustomerID are always sent empty, and the header's VendorCode is
            ' sent as FromLoc.
            myCommand.Parameters.AddWithValue("WarehouseCode", String.Empty)
            myCommand.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            myCommand.Parameters.AddWithValue("DocumentDate", .GRNConfirmDt)
            myCommand.Parameters.AddWithValue("FromLoc", .VendorCode)
            myCommand.Parameters.AddWithValue("ToLoc", .ToLoc)
            myCommand.Parameters.AddWithValue("SpecialInstruction", .SpecialInstruction)
            myCommand.Parameters.AddWithValue("CustomerID", String.Empty)
            myCommand.Parameters.AddWithValue("UserDef1", .UserDef1)
            myCommand.Parameters.AddWithValue("UserDef2", .UserDef2)
            myCommand.Parameters.AddWithValue("UserDef3", .UserDef3)
            myCommand.Parameters.AddWithValue("UserDef4", .UserDef4)
            myCommand.Parameters.AddWithValue("UserDef5", .UserDef5)
            ' TotalCost and TotalPrice are the rounded sums that DoSyncData built up over every
            ' line of the file.
            myCommand.Parameters.AddWithValue("TotalCost", .TotalCost)
            myCommand.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            myCommand.Parameters.AddWithValue("FileName", .FileName)
            myCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
            myCommand.Parameters.AddWithValue("AcUserID", .UserID)
        End With

        myCommand.ExecuteNonQuery()
    End Sub

End Class

''' <summary>
''' Header values of one import file, filled from its first line, with TotalCost and TotalPrice
''' summed over its accepted lines and passed to the header procedure.
''' </summary>
Public Class AcStockTransferM_IBTC
    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property ReceiptNo As String
    Public Property HostHeaderNo As String
    Public Property CompanyCode As String
    ''' <summary>
    ''' Parsed from the first line's date field and copied to every detail line.
    ''' </summary>
    Public Property GRNConfirmDt As Date
    Public Property VendorCode As String
    Public Property ToLoc As String
    Public Property SpecialInstruction As String
    Public Property UserDef1 As String
    Public Property UserDef2 As String
    Public Property UserDef3 As String
    Public Property UserDef4 As String
    Public Property UserDef5 As String
    Public Property TotalCost As Decimal
    Public Property TotalPrice As Decimal
    Public Property FileName As String
    Public Property AcCompanyID As String
    Public Property UserID As String
End Class

''' <summary>
''' Imports semicolon-separated stock transfer files with the .wlt extension from the import folder,
''' one document per file, and saves each valid file as a posted transfer. DoSyncData reads a file
''' line by line: the first non-blank line fills the header object, and every line that passes, the
''' first one included, becomes a numbered item whose insert script is queued in a string builder.
''' Checks on the header, on each item and on the header fields that each line repeats append
''' messages to the shared error log, and the first failing line sends the file to the error folder
''' with nothing saved. A clean file is written in one transaction, in this order: the header
''' through AddToDocumentMaster, then the queued item batch, then the posting procedure; after that
''' the file moves to the processed folder. The connection and transaction fields are shared between
''' methods, so AddToDocumentMaster relies on DoSyncData having already begun the transaction.
''' </summary>
Public Class WMSBCSTaskRun_Import_Stock_Transfer_Wlt
    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Sent as the TransferType argument of every queued item script, so each item is marked as
    ''' coming from this import.
    ''' </summary>
    Private Const TransferType As String = "WLT"

    ''' <summary>
    ''' Replaced at the start of each DoSyncData run by a connection built from the task's
    ''' connection string. IsRecordExist and AddToDocumentMaster both use this field, so they work
    ''' only while that run holds the connection open.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Set just before the header is saved. AddToDocumentMaster, the item batch and the posting
    ''' command all use it, so the three writes commit or roll back together.
    ''' </summary>
    Private myTransaction As SqlClient.SqlTransaction

    ''' <summary>
    ''' Default procedure names. DoSyncData passes the current value to GetWMSTaskStoredProcName and
    ''' stores whatever it returns, so the field keeps the resolved name after the run.
    ''' </summary>
    Private strStoreProcName_MasterData As String = "pfWMSBCSImportStockTransferM"
    Private strStoreProcName_DetailData As String = "pfWMSBCSImportStockTransferD"
    ''' <summary>
    ''' Adds nothing of its own and defers to the base run.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' DoSyncData later turns the task identifier set here into text to look up the stored
    ''' procedure names, so it must stay the WLT transfer value.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSFER_WLT
    End Sub
    ''' <summary>
    ''' Each matching file is handled on its own: a failing file is logged and moved to the error
    ''' folder, and the loop goes on to the next file. An exception instead stops the whole run,
    ''' leaving the current and later files in the import folder, with the connection closed by the
    ''' outer Finally.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        ' One connection is opened for the whole run and shared by every file.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        Dim strRecordType_MasterData As String = "MasterData"
        Dim strRecordType_DetailData As String = "DetailData"

        ' Both names are resolved once per run, before any file is read, so every file in the run
        ' uses the same header and item procedures.
        strStoreProcName_MasterData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strRecordType_MasterData, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strRecordType_DetailData, strStoreProcName_DetailData)

        ' Only the import folder itself is searched, not its subfolders.
        Dim objFiles() As String = System.IO.Directory.GetFiles(ImportPath, "*.wlt", IO.SearchOption.TopDirectoryOnly)

        If objFiles.Length = 0 Then
            ' With no files, a single log entry with an empty file name and zero counts records
            ' the empty run, and the loop below does nothing.
            AddToTaskLog(String.Empty, objFiles.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If

        For Each objFile In objFiles
            ' SyncErrorLog is shared across all files, so its length here marks where this file's
            ' messages begin. The error paths log only the text appended after this point.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length
            Dim ErrorFound As Boolean = False
            ' Collects one EXEC line per item. The batch runs only after the whole file has
            ' passed, so an error on a late line leaves the database untouched.
            Dim strSQLBuilder As New Text.StringBuilder

            SetProgressText("Import Stock Transfer...")

            Dim tempCounter As Integer = 0
            ' Used only for the progress display. Blank lines are counted as well, because the
            ' loop advances the bar for them too.
            Dim totalCounter As Integer = System.IO.File.ReadAllLines(objFile).Length
            pbarMaster.Properties.Maximum = totalCounter
            pbarMaster.Position = 0

            ' Closed before each MoveFile, because an open reader would keep the file locked, and
            ' closed again by the Finally; a second Dispose of a StreamReader has no further
            ' effect.
            Dim myFileStream As New System.IO.StreamReader(objFile, Text.Encoding.UTF8)
            Try

            Dim strLine As String
            ' ItemNo is both the number given to the next queued item and the marker for the
            ' header line: while it is still 1, no item has been queued, so the current line is
            ' read as the header.
            Dim ItemNo As Integer = 1
            ' Each branch that keeps looping reads the next line itself before Continue Do, and
            ' every other branch leaves with Exit Do. The loop therefore ends at the end of the
            ' file or at the first stop.
            strLine = myFileStream.ReadLine()
            Dim dtStockTransferM As New AcStockTransferM_WLT
            Do Until strLine Is Nothing
                tempCounter += 1
                SetProgressText(String.Format("Import Stock Transfer [{0} / {1}]...", tempCounter.ToString, totalCounter.ToString))
                pbarMaster.Position += 1
                ' Lets the window repaint the progress text and bar while the loop holds the
                ' thread.
                Application.DoEvents()

                If strLine = String.Empty Then
                    ' A blank line before any item is skipped with no effect, but a blank line
                    ' after items still uses up a number: item, blank line, item gives items 1 and
                    ' 3.
                    If ItemNo <> 1 Then ItemNo = ItemNo + 1
                    strLine = myFileStream.ReadLine
                    Continue Do
                End If

                ' Fields are split on every semicolon with no quoting, so a value that contains a
                ' semicolon shifts all later fields. Empty fields are kept.
                Dim objRecord As String() = strLine.Split(";"c)

                ' Exactly 14 fields means the line carries a customer ID at index 9, which moves
                ' SKU, name, quantity and unit to indexes 10 to 13. With 13 fields, or more than
                ' 14, SKU is read from index 9.
                Dim AcctNoSKUDesc As Boolean = False
                If objRecord.Length = 14 Then
                    AcctNoSKUDesc = True
                End If

                ' A first line not starting with TRANSFER (in any case) ends reading without a log
                ' entry, and the file stays in the folder. A later line of another document type
                ' fails the file.
                If objRecord(0).ToString.ToUpper <> "TRANSFER" Then
                    If ItemNo = 1 Then Exit Do
                    ErrorFound = True
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", objRecord(0).ToString))
                End If

                ' A line needs at least 13 fields. A shorter one, header line included, fails the
                ' file instead of throwing.
                If objRecord.Length < 13 Then
                    ErrorFound = True
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(String.Format("Incorrect number of fields: {0}", objRecord.Length))
                ElseIf ItemNo = 1 Then
                    With dtStockTransferM
                        ' The document type is kept as written, and every later line is compared
                        ' against this exact text.
                        .DocumentType = objRecord(0).ToString
                        .OrderType = objRecord(1).ToString
                        .TransNo = objRecord(2).ToString
                        .WarehouseCode = objRecord(3).ToString
                        .CompanyCode = objRecord(4).ToString

                        ' The value must be exactly fourteen digits: four for the year, then two
                        ' each for month, day, hour in 24-hour form, minute and second. On failure
                        ' a fallback date is stored and the file fails.
                        If Not Date.TryParseExact(objRecord(5).ToString, "yyyyMMddHHmmss", Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, .TransDt) Then
                            .TransDt = New Date(1899, 1, 1)
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("{0} : {1}", "Incorrect Date format", objRecord(5).ToString))
                        End If

                        .FromLoc = objRecord(6).ToString
                        .ToLoc = objRecord(7).ToString
                        .SpecialInstruction = objRecord(8).ToString
                        ' Read on the header line only. Without a customer field the ID is empty,
                        ' which passes the length check below.
                        If AcctNoSKUDesc = True Then .CustomerID = objRecord(9).ToString Else .CustomerID = String.Empty

                        ' The totals start at zero, and each queued item adds its rounded cost and
                        ' price, so the saved header carries the sum over all items.
                        .TotalCost = 0
                        .TotalPrice = 0
                        ' Stored without the folder or the extension.
                        .FileName = System.IO.Path.GetFileNameWithoutExtension(objFile)
                        .UserID = "PROCESS MANAGER"

                        ' When import is limited to this system's company code, a header for
                        ' another company ends the file silently: no log entry is written and the
                        ' file stays in the import folder.
                        If IsImportFileByWMSCompanyCode = "Y" Then
                            If .CompanyCode <> WMSCompanyCode Then
                                Exit Do
                            End If
                        End If

                        ' Each header check below runs even when an earlier one has failed, so one
                        ' log entry can list several problems. Any of them stops the file before
                        ' an item is queued.
                        If .TransNo.Length > 20 Then
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                        End If

                        ' A failed lookup also counts as existing, because IsRecordExist returns
                        ' True when its query throws.
                        If IsRecordExist(.TransNo) Then
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Document {0} already exist", .TransNo))
                        End If

                        ' FromLoc and ToLoc must pass both this warehouse check and the location
                        ' checks below, and each check writes its own message.
                        If Not IsWarehouseExist(.WarehouseCode) Then
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("WarehouseCode {0} does not exist in WMS Location", .WarehouseCode))
                        End If

                        If Not IsWarehouseExist(.FromLoc) Then
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("From Location {0} does not exist in WMS Location", .FromLoc))
                        End If

                        If Not IsWarehouseExist(.ToLoc) Then
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("To Location {0} does not exist in WMS Location", .ToLoc))
                        End If

                        If Not IsLocationExist(.FromLoc) Then
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Ship From Location {0} does not exist", .FromLoc))
                        End If

                        If Not IsLocationExist(.ToLoc) Then
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Ship To Location {0} does not exist", .ToLoc))
                        End If

                        If .CustomerID.Length > 20 Then
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine("Customer ID exceded the maximum length of 20 characters")
                        End If

                    End With
                End If

                ' On the header line this also builds item 1 from that same line, so a one-line
                ' file gives a document with one item.
                If ErrorFound = False Then
                    Dim dtStockTransferD As New AcStockTransferD_WLT
                    With dtStockTransferD
                        .TransDt = dtStockTransferM.TransDt
                        .ItemNo = ItemNo
                        ' The quantity is parsed using the current culture's number format. A
                        ' non-numeric one fails the file.
                        If AcctNoSKUDesc = False Then
                            .SKU = objRecord(9).ToString
                            .Fullname = objRecord(10).ToString
                            If Not Decimal.TryParse(objRecord(11).ToString, .TransQty) Then
                                ErrorFound = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect Quantity: {0}", objRecord(11).ToString))
                            End If
                            .UOM = objRecord(12).ToString
                        Else
                            .SKU = objRecord(10).ToString
                            .Fullname = objRecord(11).ToString
                            If Not Decimal.TryParse(objRecord(12).ToString, .TransQty) Then
                                ErrorFound = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect Quantity: {0}", objRecord(12).ToString))
                            End If
                            .UOM = objRecord(13).ToString
                        End If
                        ' Comes from the task, not from the file.
                        .AcCompanyID = AcCompanyID
                        .UserID = "PROCESS MANAGER"

                        ' Each later line must repeat the header's document type, number,
                        ' warehouse and company exactly as the header line had them. On the header
                        ' line itself these always match.
                        If objRecord(0).ToString = dtStockTransferM.DocumentType Then
                            dtStockTransferD.DocumentType = dtStockTransferM.DocumentType
                        Else
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", objRecord(0).ToString))
                        End If
                        If objRecord(2).ToString = dtStockTransferM.TransNo Then
                            dtStockTransferD.TransNo = dtStockTransferM.TransNo
                        Else
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Document No: {0}", objRecord(2).ToString))
                        End If

                        If objRecord(3).ToString = dtStockTransferM.WarehouseCode Then
                            dtStockTransferD.WarehouseCode = dtStockTransferM.WarehouseCode
                        Else
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Warehouse Code: {0}", objRecord(3).ToString))
                        End If

                        If objRecord(4).ToString = dtStockTransferM.CompanyCode Then
                            dtStockTransferD.CompanyCode = dtStockTransferM.CompanyCode
                        Else
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Company Code: {0}", objRecord(4).ToString))
                        End If

                        If IsStockExist(.SKU, .UOM) = False Then
                            ErrorFound = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Stock ID {0} not found", .SKU))
                        End If
                    End With

                    ' Each item's cost and price are rounded by DoRoundOffPrice before being
                    ' added, so the totals are sums of rounded line amounts. For example, a unit
                    ' cost of 2.5 and a quantity of 3 add the rounded value of 7.5. These lines
                    ' run even when the current line has just failed, but the file is then
                    ' rejected and the totals are never saved.
                    dtStockTransferM.TotalCost += DoRoundOffPrice(GetStockCost(dtStockTransferD.SKU, dtStockTransferD.UOM) * dtStockTransferD.TransQty)
                    dtStockTransferM.TotalPrice += DoRoundOffPrice(GetItemPrice(dtStockTransferD.SKU, dtStockTransferD.UOM) * dtStockTransferD.TransQty)
                    If ErrorFound = False Then
                        ' The values set below are turned into script text by GenerateScript and
                        ' appended to the batch as one line, which names the resolved detail
                        ' procedure.
                        Dim SQLScr As New SymeTra(String.Format("EXEC [{0}] @TransferType#s, @DocumentNo#s, @HostHeaderNo#s, @CompanyCode#s, @ItemNo#n, @SKU#s, @Fullname#s, @ItemQuantity#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData))
                        With dtStockTransferD

                            SQLScr.SetParameter("TransferType", TransferType, True)
                            SQLScr.SetParameter("DocumentNo", .TransNo, True)
                            ' The header number is always sent empty from this import.
                            SQLScr.SetParameter("HostHeaderNo", String.Empty, True)
                            SQLScr.SetParameter("CompanyCode", .CompanyCode, True)
                            SQLScr.SetParameter("ItemNo", .ItemNo)
                            SQLScr.SetParameter("SKU", .SKU, True)
                            SQLScr.SetParameter("Fullname", .Fullname, True)
                            SQLScr.SetParameter("ItemQuantity", .TransQty)
                            SQLScr.SetParameter("UOM", .UOM, True)
                            SQLScr.SetParameter("AcCompanyID", .AcCompanyID, True)
                            SQLScr.SetParameter("AcUserID", .UserID, True)
                        End With

                        strSQLBuilder.AppendLine(SQLScr.GenerateScript(False))
                        ' Only a queued item advances ItemNo, so items are numbered 1, 2, 3 across
                        ' the lines, apart from gaps left by blank lines.
                        ItemNo = ItemNo + 1
                        strLine = myFileStream.ReadLine
                        Continue Do
                    Else
                        ' Drops the items already queued, so nothing from this file can reach the
                        ' database.
                        strSQLBuilder.Clear()
                        ' The log entry gets the messages added for this file, the failing line
                        ' and the whole file text; status 1 marks the failure.
                        AddToTaskLog(objFile, totalCounter, tempCounter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLine), IO.File.ReadAllText(objFile))
                        ' The reader is closed before the move so that the open file does not
                        ' block it.
                        myFileStream.Dispose()
                        MoveFile(objFile, TaskStatus.Err)
                        Exit Do
                    End If

                Else
                    ' Reached when the header line failed validation, a line has too few fields or a
                    ' later line is of another document type. Nothing queued from the file is saved.
                    AddToTaskLog(objFile, totalCounter, tempCounter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLine), IO.File.ReadAllText(objFile))
                    myFileStream.Dispose()
                    MoveFile(objFile, TaskStatus.Err)
                    Exit Do
                End If
            Loop

            ' The order is header, then queued items, then posting, in one transaction. If a step
            ' throws, closing the connection rolls back the earlier ones.
            If ErrorFound = False AndAlso strSQLBuilder.Length > 0 Then
                SetProgressText(String.Format("Saving Document {0} ...", dtStockTransferM.TransNo))
                Application.DoEvents()

                ' The transaction begins only now, after the whole file has been read and checked,
                ' so it is held only for the three writes below.
                myTransaction = myConnection.BeginTransaction()
                ' The header is inserted first, inside the transaction, before the item batch and
                ' the posting run.
                AddToDocumentMaster(dtStockTransferM)

                ' The queued lines run as one text batch, and the 600-second timeout applies to
                ' the batch as a whole.
                Dim myComm As New SqlClient.SqlCommand(strSQLBuilder.ToString, myConnection, myTransaction)
                myComm.CommandType = CommandType.Text
                myComm.CommandTimeout = 600
                myComm.ExecuteNonQuery()

                'post
                Dim posttransferSQL As New System.Text.StringBuilder
                ' The posting procedure is called by a fixed name, not looked up per task like the
                ' header and item procedures.
                Dim scrposttransferSQL As New SymeTra("EXEC dbo.pfPostStockTransfer @DocumentNo#s")
                scrposttransferSQL.SetParameter("DocumentNo", dtStockTransferM.TransNo, True)
                posttransferSQL.AppendLine(scrposttransferSQL.GenerateScript(False))

                Dim commandposttransferSQL As New SqlClient.SqlCommand(posttransferSQL.ToString, myConnection, myTransaction)
                commandposttransferSQL.CommandType = CommandType.Text
                commandposttransferSQL.CommandTimeout = 600
                commandposttransferSQL.ExecuteNonQuery()
                ' Only after the commit is the file logged as done, with status 0 where the error
                ' paths pass 1, and moved to the processed folder.
                myTransaction.Commit()

                AddToTaskLog(objFile, totalCounter, tempCounter, 0, String.Empty, IO.File.ReadAllText(objFile))
                myFileStream.Dispose()
                MoveFile(objFile, TaskStatus.Processed)

            End If
            Finally
                ' Runs on every path, including the Exit Do cases that leave the file in place,
                ' and on any exception.
                myFileStream.Dispose()
            End Try
        Next
        Finally
            ' Closes the run's connection even when a file throws, which also ends any uncommitted
            ' transaction.
            myConnection.Close()
        End Try
        ' After the last file the bar is shown as full, whatever happened to the files.
        pbarMaster.Position = pbarMaster.Properties.Maximum
    End Sub
    ''' <summary>
    ''' Returns True when the document number already exists as a key in AcStockTransferM, using a
    ''' parameterized query. The result starts as True and any exception is swallowed, so a failed
    ''' query reports the document as existing and the caller rejects the file. The query runs on
    ''' the shared connection without the transaction, which DoSyncData has not begun yet when it
    ''' calls this function.
    ''' </summary>
    Private Function IsRecordExist(paramDocNum As String) As Boolean
        Dim blnResult As Boolean = True

        Try
            Using myDataAdapter As New SqlClient.SqlDataAdapter("SELECT 1 AS Result FROM AcStockTransferM WHERE AcStockTransferMID = @AcStockTransferMID", myConnection)

                myDataAdapter.SelectCommand.CommandType = CommandType.Text
                myDataAdapter.SelectCommand.Parameters.AddWithValue("@AcStockTransferMID", paramDocNum)
                Dim myDT As New DataTable
                myDataAdapter.Fill(myDT)

                If myDT.Rows.Count = 0 Then
                    blnResult = False
                End If
            End Using

        Catch ex As Exception

        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Inserts the header through the resolved master procedure on the shared connection and
    ''' transaction, so DoSyncData must begin myTransaction before calling it. The five user-defined
    ''' fields are always empty, and the company ID comes from the task rather than from the header
    ''' object.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramStockTransferM As AcStockTransferM_WLT)
        Dim myComm As New SqlClient.SqlCommand(strStoreProcName_MasterData, myConnection, myTransaction)
        myComm.CommandType = CommandType.StoredProcedure
        myComm.CommandTimeout = 600
        With paramStockTransferM
            myComm.Parameters.AddWithValue("DocumentNo", .TransNo)
            myComm.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            myComm.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            ' A date that failed to parse stops the file before this point, so a saved header
            ' always carries the date parsed from the file.
            myComm.Parameters.AddWithValue("DocumentDate", .TransDt)
            myComm.Parameters.AddWithValue("FromLoc", .FromLoc)
            myComm.Parameters.AddWithValue("ToLoc", .ToLoc)
            myComm.Parameters.AddWithValue("SpecialInstruction", .SpecialInstruction)
            myComm.Parameters.AddWithValue("CustomerID", .CustomerID)
            myComm.Parameters.AddWithValue("UserDef1", String.Empty)
            myComm.Parameters.AddWithValue("UserDef2", String.Empty)
            myComm.Parameters.AddWithValue("UserDef3", String.Empty)
            myComm.Parameters.AddWithValue("UserDef4", String.Empty)
            myComm.Parameters.AddWithValue("UserDef5", String.Empty)
            ' Both totals are sums of the per-item rounded amounts built up in DoSyncData.
            myComm.Parameters.AddWithValue("TotalCost", .TotalCost)
            myComm.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            myComm.Parameters.AddWithValue("FileName", .FileName)
            myComm.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
            myComm.Parameters.AddWithValue("AcUserID", .UserID)
        End With
        myComm.ExecuteNonQuery()
    End Sub

End Class

''' <summary>
''' Header of one transfer document, filled from the first line of a file. Besides the values read
''' from that line, it holds the running cost and price totals, the source file name and the fixed
''' user.
''' </summary>
Public Class AcStockTransferM_WLT
    Private _DocumentType As String
    Public Property DocumentType As String
        Get
            Return Me._DocumentType
        End Get
        Set(ByVal value As String)
            Me._DocumentType = value
        End Set
    End Property

    Private _OrderType As String
    Public Property OrderType As String
        Get
            Return Me._OrderType
        End Get
        Set(ByVal value As String)
            Me._OrderType = value
        End Set
    End Property

    Private _TransNo As String
    Public Property TransNo As String
        Get
            Return Me._TransNo
        End Get
        Set(ByVal value As String)
            Me._TransNo = value
        End Set
    End Property

    Private _WarehouseCode As String
    Public Property WarehouseCode As String
        Get
            Return Me._WarehouseCode
        End Get
        Set(ByVal value As String)
            Me._WarehouseCode = value
        End Set
    End Property

    Private _CompanyCode As String
    Public Property CompanyCode As String
        Get
            Return Me._CompanyCode
        End Get
        Set(ByVal value As String)
            Me._CompanyCode = value
        End Set
    End Property

    Private _TransDt As Date
    Public Property TransDt As Date
        Get
            Return Me._TransDt
        End Get
        Set(ByVal value As Date)
            Me._TransDt = value
        End Set
    End Property

    Private _FromLoc As String
    Public Property FromLoc As String
        Get
            Return Me._FromLoc
        End Get
        Set(ByVal value As String)
            Me._FromLoc = value
        End Set
    End Property

    Private _ToLoc As String
    Public Property ToLoc As String
        Get
            Return Me._ToLoc
        End Get
        Set(ByVal value As String)
            Me._ToLoc = value
        End Set
    End Property

    Private _SpecialInstruction As String
    Public Property SpecialInstruction As String
        Get
            Return Me._SpecialInstruction
        End Get
        Set(ByVal value As String)
            Me._SpecialInstruction = value
        End Set
    End Property

    Private _CustomerID As String
    Public Property CustomerID As String
        Get
            Return Me._CustomerID
        End Get
        Set(ByVal value As String)
            Me._CustomerID = value
        End Set
    End Property

    Private _TotalCost As Decimal
    Public Property TotalCost As Decimal
        Get
            Return Me._TotalCost
        End Get
        Set(ByVal value As Decimal)
            Me._TotalCost = value
        End Set
    End Property

    Private _TotalPrice As Decimal
    Public Property TotalPrice As Decimal
        Get
            Return Me._TotalPrice
        End Get
        Set(ByVal value As Decimal)
            Me._TotalPrice = value
        End Set
    End Property

    Private _FileName As String
    Public Property FileName As String
        Get
            Return Me._FileName
        End Get
        Set(ByVal value As String)
            Me._FileName = value
        End Set
    End Property

    Private _AcCompanyID As String
    Public Property AcCompanyID As String
        Get
            Return Me._AcCompanyID
        End Get
        Set(ByVal value As String)
            Me._AcCompanyID = value
        End Set
    End Property

    Private _UserID As String
    Public Property UserID As String
        Get
            Return Me._UserID
        End Get
        Set(ByVal value As String)
            Me._UserID = value
        End Set
    End Property
End Class

''' <summary>
''' One item line of a transfer: the header fields it repeats, its item number, stock, quantity and
''' unit. Its values are copied into the item script when the line passes its checks.
''' </summary>
Public Class AcStockTransferD_WLT
    Private _DocumentType As String
    Public Property DocumentType As String
        Get
            Return Me._DocumentType
        End Get
        Set(ByVal value As String)
            Me._DocumentType = value
        End Set
    End Property

    Private _OrderType As String
    Public Property OrderType As String
        Get
            Return Me._OrderType
        End Get
        Set(ByVal value As String)
            Me._OrderType = value
        End Set
    End Property

    Private _TransNo As String
    Public Property TransNo As String
        Get
            Return Me._TransNo
        End Get
        Set(ByVal value As String)
            Me._TransNo = value
        End Set
    End Property

    Private _WarehouseCode As String
    Public Property WarehouseCode As String
        Get
            Return Me._WarehouseCode
        End Get
        Set(ByVal value As String)
            Me._WarehouseCode = value
        End Set
    End Property

    Private _CompanyCode As String
    Public Property CompanyCode As String
        Get
            Return Me._CompanyCode
        End Get
        Set(ByVal value As String)
            Me._CompanyCode = value
        End Set
    End Property

    Private _TransDt As Date
    Public Property TransDt As Date
        Get
            Return Me._TransDt
        End Get
        Set(ByVal value As Date)
            Me._TransDt = value
        End Set
    End Property

    Private _ItemNo As Integer
    Public Property ItemNo As Integer
        Get
            Return Me._ItemNo
        End Get
        Set(ByVal value As Integer)
            Me._ItemNo = value
        End Set
    End Property

    Private _SKU As String
    Public Property SKU As String
        Get
            Return Me._SKU
        End Get
        Set(ByVal value As String)
            Me._SKU = value
        End Set
    End Property

    Private _Fullname As String
    Public Property Fullname As String
        Get
            Return Me._Fullname
        End Get
        Set(ByVal value As String)
            Me._Fullname = value
        End Set
    End Property

    Private _TransQty As Decimal
    Public Property TransQty As Decimal
        Get
            Return Me._TransQty
        End Get
        Set(ByVal value As Decimal)
            Me._TransQty = value
        End Set
    End Property

    Private _UOM As String
    Public Property UOM As String
        Get
            Return Me._UOM
        End Get
        Set(ByVal value As String)
            Me._UOM = value
        End Set
    End Property

    Private _AcCompanyID As String
    Public Property AcCompanyID As String
        Get
            Return Me._AcCompanyID
        End Get
        Set(ByVal value As String)
            Me._AcCompanyID = value
        End Set
    End Property

    Private _UserID As String
    Public Property UserID As String
        Get
            Return Me._UserID
        End Get
        Set(ByVal value As String)
            Me._UserID = value
        End Set
    End Property
End Class

' Imports customer delivery orders, together with their matching invoices, from
' semicolon-separated ".do" files in the import folder, one document per file. DoSyncData reads
' each file line by line. The first data line fills the header, each data line adds a detail, and
' values are checked against the sales order tables through the private lookup helpers on the
' shared open connection. Accepted details become two scripts, one for delivery order lines and
' one for invoice lines. When a whole file passes, one transaction writes and posts the delivery
' order, then writes and posts the invoice, and the file is moved to the processed or error
' location.
Imports System.Data.SqlClient
Imports System.IO
Imports ValbeRo.WMSBCSTaskBase
Imports ValbeRo.ProcessManagerUtils
Imports SmartAccLibrary
Imports Atp.FileSystem.ftp
Imports System.Text
Imports DevExpress.XtraSplashScreen

''' <summary>
''' Shares myConnection and myTransaction between DoSyncData and the helpers. The helpers therefore
''' only work while DoSyncData holds the connection open, and the two master inserts only work once
''' a transaction has begun.
''' </summary>
Public Class WMSBCSTaskRun_Import_Customer_DO_Inv
    Inherits WMSBCSTaskBase
    ''' <summary>
    ''' Replaced by a new connection built from the base connection string each time DoSyncData
    ''' runs; the instance created here is never opened.
    ''' </summary>
    Private myConnection As New SqlConnection()
    ''' <summary>
    ''' Begun per file just before saving. The master-insert methods enlist their commands in it,
    ''' which SqlClient requires for any command on a connection that has an open local transaction.
    ''' </summary>
    Private myTransaction As SqlTransaction
    ''' <summary>
    ''' Default procedure names. DoSyncData overwrites all four with the names returned by
    ''' GetWMSTaskStoredProcName for this task, passing each current value along.
    ''' </summary>
    Private strStoreProcName_MasterData_DO As String = "pfWMSBCSImportCusDeliveryOrderM"
    Private strStoreProcName_DetailData_DO As String = "pfWMSBCSImportCusDeliveryOrderD"
    Private strStoreProcName_MasterData_INV As String = "pfWMSBCSImportCusInvoiceM"
    Private strStoreProcName_DetailData_INV As String = "pfWMSBCSImportCusInvoiceD"

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As WMSBCSTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' The task ID set here is the key DoSyncData uses to look up the stored procedure names.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_DO_INV
    End Sub

    ''' <summary>
    ''' Files are processed independently. A validation failure logs the file and moves it to the
    ''' error location without touching the others. An exception, however, leaves the loop and skips
    ''' the remaining files, and the Finally block only releases the reader and the connection.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        ' Opened here because every helper below queries through this connection while files are
        ' read, before any transaction exists.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Dim myFile As StreamReader = Nothing
        Try

        '----------------Get SP Name----------------
        Dim strTaskMasterCode As String = "MasterData_DO"
        Dim strTaskDetailCode As String = "DetailData_DO"
        ' The codes "MasterData_DO" and "DetailData_DO" and, below, "MasterData_Invoice" and
        ' "DetailData_Invoice" select which configured procedure replaces each default. The two
        ' code variables are reused for the invoice pair.
        strStoreProcName_MasterData_DO = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskMasterCode, strStoreProcName_MasterData_DO)
        strStoreProcName_DetailData_DO = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskDetailCode, strStoreProcName_DetailData_DO)

        strTaskMasterCode = "MasterData_Invoice"
        strTaskDetailCode = "DetailData_Invoice"
        strStoreProcName_MasterData_INV = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskMasterCode, strStoreProcName_MasterData_INV)
        strStoreProcName_DetailData_INV = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskDetailCode, strStoreProcName_DetailData_INV)

        '----------------Process Import----------------
        Dim aryFi As String() = Directory.GetFiles(ImportPath, "*.do", SearchOption.TopDirectoryOnly)

        ' With no files, a single log entry is written carrying Err_Msg_Import and zero counts;
        ' the loop below then does nothing.
        If aryFi.Length = 0 Then
            Dim mSyncRemarks As String = Err_Msg_Import
            AddToTaskLog(String.Empty, aryFi.Length, 0, 0, mSyncRemarks, String.Empty)
        End If

        For Each tmpItem As String In aryFi
            Dim isError As Boolean = False
            Dim strSQLSyntaxDO As New StringBuilder
            Dim strSQLSyntaxINV As New StringBuilder
            SetProgressText("Import Customer Delivery Order and Invoice...")

            Dim intCount As Integer = 0
            ' Counts every physical line, blank ones included, because intCount below also
            ' advances on blank lines. After a full read the bar therefore ends at its maximum.
            Dim intTotalRec As Integer = System.IO.File.ReadAllLines(tmpItem).Length
            pbarMaster.Properties.Maximum = intTotalRec
            pbarMaster.Position = 0

            ' Opened as UTF-8, separately from the ReadAllLines count above. It is held in a
            ' variable declared outside the loop so the Finally block can release it if an
            ' exception interrupts reading.
            myFile = New StreamReader(tmpItem, System.Text.Encoding.UTF8)
            Dim strNextLine As String
            Dim intItemNo As Integer = 1
            ' Maps each sales order number accepted in this file to its customer ID. It starts
            ' with the header's order and lets detail lines name further orders only when those
            ' share the same customer.
            Dim dictHostDocNo As New Dictionary(Of String, String)
            ' Running shipped total per "order;line" key across this file, so several lines
            ' against the same sales order line are checked together against its balance.
            Dim dictShippedQty As New Dictionary(Of String, Decimal)

            strNextLine = myFile.ReadLine
            ' One header object per file. It is filled only from the first data line and reused by
            ' every detail as the reference for consistency checks and totals.
            Dim cusDOInvM As New WMS_AcCusDO_Inv_M

            Do While strNextLine IsNot Nothing
                intCount += 1
                SetProgressText($"Import Customer Delivery Order and Invoice [{intCount.ToString} / {intTotalRec.ToString}]...")
                pbarMaster.Position += 1
                Application.DoEvents()

                Dim ReadDataList() As String

                ' Blank lines before the first detail leave the item number at 1, so the next data
                ' line is still read as the header. Blank lines after it advance the number and
                ' leave a gap. Example: data, blank, data gives item numbers 1 and 3.
                If strNextLine = String.Empty Then

                    If intItemNo <> 1 Then
                        intItemNo += 1
                    End If
                    strNextLine = myFile.ReadLine

                Else
                    ' Split on semicolon.
                    ReadDataList = strNextLine.Split(";"c)

                    ' A line whose second field is not "ECOM" ends reading without setting an
                    ' error. Details accepted before it are still saved below, and the file is
                    ' moved to processed. If it is the first data line, nothing is saved and the
                    ' file stays where it is. A line with fewer than two fields throws here.
                    If ReadDataList(1).ToString.ToUpper <> "ECOM" Then
                        Exit Do
                    End If

                    ' The header reads up to field 20, so the first data line needs at least 21
                    ' fields. Later lines read up to field 19 and need at least 20. A shorter line
                    ' throws IndexOutOfRangeException, which is not caught inside the loop.
                    If intItemNo = 1 Then
                        With cusDOInvM
                            .DocumentType = ReadDataList(0).ToString
                            .OrderType = ReadDataList(1).ToString
                            .SONo = ReadDataList(2).ToString
                            .HostHeaderNo = ReadDataList(3).ToString
                            .WarehouseCode = ReadDataList(4).ToString
                            .CompanyCode = ReadDataList(5).ToString

                            Dim tmpCulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
                            Dim strDeliveryDate As String = ReadDataList(6).ToString
                            Dim strDeliveryDateFormat As String = "yyyyMMddHHmmss"

                            ' Expects exactly fourteen digits, year through seconds. On failure
                            ' the header is still filled, but the error flag set here makes the
                            ' file be rejected once the header block ends.
                            If DateTime.TryParseExact(strDeliveryDate, strDeliveryDateFormat, tmpCulture, System.Globalization.DateTimeStyles.None, .ShippedDt) = False Then
                                .ShippedDt = New DateTime(1899, 1, 1)
                                isError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect Date format : {ReadDataList(6).ToString}")
                            End If

                            .ShipToCode = ReadDataList(7).ToString
                            .ShipToFullName = ReadDataList(8).ToString

                            .SpecialInstruction = ReadDataList(9).ToString
                            .UserDef1 = ReadDataList(10).ToString
                            .UserDef2 = ReadDataList(11).ToString
                            .UserDef3 = ReadDataList(12).ToString
                            .UserDef4 = ReadDataList(13).ToString
                            .UserDef5 = ReadDataList(14).ToString

                            .Remark = ReadDataList(20).ToString
                            .TotalPrice = 0
                            .TotalDiscount = 0
                            ' The file name without its extension is stored with both master
                            ' records.
                            .FileName = Path.GetFileNameWithoutExtension(tmpItem)

                            .AcCompanyID = AcCompanyID
                            .UserID = "PROCESS MANAGER"

                            ' When company filtering is switched on with "Y", a file for another
                            ' company ends reading before any detail is built. Nothing is then
                            ' saved, logged or moved for that file.
                            If IsImportFileByWMSCompanyCode = "Y" Then
                                If .CompanyCode <> WMSCompanyCode Then
                                    Exit Do
                                End If
                            End If

                            ' Every header check runs even after an earlier one fails, so
                            ' SyncErrorLog collects all header problems of the line before the
                            ' file is rejected below.
                            If .SONo.Length > 20 Then
                                isError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                            End If
                            ' IsRecordExist also returns True when its query throws, so a lookup
                            ' failure rejects the document as a duplicate.
                            If IsRecordExist(.SONo) Then
                                isError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Document {.SONo} already exist")
                            End If

                            If IsWarehouseExist(.WarehouseCode) = False Then
                                isError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"WarehouseCode {.WarehouseCode} does not exist")
                            End If
                            ' Only a sales order that is found gets its customer ID recorded; this
                            ' seeds dictHostDocNo for the detail checks.
                            If IsSOExist(.HostHeaderNo) = False Then
                                isError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Sales Order {.HostHeaderNo} does not exist")
                            Else
                                dictHostDocNo.Add(.HostHeaderNo, GetDocumentCustomerID(.HostHeaderNo))
                            End If

                            If .Remark Is Nothing Then
                                .Remark = String.Empty
                            Else
                                If .Remark.Length > 100 Then
                                    isError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine($"Document Remark exceded the maximum length of 100 characters")
                                End If
                            End If
                        End With
                    End If

                    ' Header errors are handled here, before any detail is built from the same
                    ' line. The task log receives the error text with the offending line and the
                    ' whole file content. The reader is disposed first so the file can be moved.
                    If isError = True Then
                        AddToTaskLog(tmpItem, intTotalRec, intCount, 1, ErrorLog(SyncErrorLog.ToString(), strNextLine), File.ReadAllText(tmpItem))
                        myFile.Dispose()
                        MoveFile(tmpItem, WMSBCSTaskBase.TaskStatus.Err)
                        Exit Do
                    End If

                    ' Detail
                    Dim cusDOInvD As New WMS_AcCusDO_Inv_D
                    With cusDOInvD
                        .HostHeaderNo = ReadDataList(3).ToString
                        .ShippedDt = cusDOInvM.ShippedDt

                        ' An empty line-number field falls back to the running item number, so the
                        ' detail refers to the sales order line at the same position it has in the
                        ' file.
                        If ReadDataList(15).ToString = String.Empty Then
                            .HostDetailNo = intItemNo
                        Else
                            .HostDetailNo = CInt(ReadDataList(15).ToString)
                        End If

                        .SKU = ReadDataList(16).ToString
                        .Fullname = ReadDataList(17).ToString
                        ' Parsed with the current culture, so the decimal separator must match the
                        ' machine's settings. Non-numeric text here, or in the CInt above, throws
                        ' and is not caught inside the loop.
                        .ShippedQty = Convert.ToDecimal(ReadDataList(18).ToString)
                        .UOM = ReadDataList(19).ToString

                        ' The discount is taken from the matching sales order line, not from the
                        ' file, and is 0 when no line matches.
                        .DiscountAmount = GetMatchingItemDiscountAmount(.HostHeaderNo, .HostDetailNo, .SKU, .UOM)

                        .AcCompanyID = AcCompanyID
                        .UserID = "PROCESS MANAGER"

                        ' These comparisons require every line of the file to carry the header's
                        ' document type, document number, warehouse and company. The detail fields
                        ' used by the scripts are only filled when they match.
                        If ReadDataList(0).ToString = cusDOInvM.DocumentType Then
                            .DocumentType = cusDOInvM.DocumentType   'For Data Checking purpose
                        Else
                            isError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Document Type: {ReadDataList(0).ToString}")
                        End If

                        If ReadDataList(2).ToString = cusDOInvM.SONo Then
                            .SONo = cusDOInvM.SONo   'For Data Checking purpose
                        Else
                            isError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Document No: {ReadDataList(2).ToString}")
                        End If

                        'check HostHeaderNo
                        If dictHostDocNo.ContainsKey(.HostHeaderNo) = False Then
                            If IsSOExist(.HostHeaderNo) Then
                                Dim tmpCustID As String = String.Empty
                                dictHostDocNo.TryGetValue(cusDOInvM.HostHeaderNo, tmpCustID)
                                If tmpCustID = GetDocumentCustomerID(.HostHeaderNo) Then
                                    dictHostDocNo.Add(.HostHeaderNo, tmpCustID)
                                Else
                                    isError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine($"Sales Order {.HostHeaderNo} contains mismatched Customer ID")
                                End If
                            Else
                                isError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect HostHeaderNo: {ReadDataList(3).ToString}")
                            End If
                        End If

                        If ReadDataList(4).ToString = cusDOInvM.WarehouseCode Then
                            .WarehouseCode = cusDOInvM.WarehouseCode   'For Data Checking purpose
                        Else
                            isError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Warehouse Code: {ReadDataList(4).ToString}")
                        End If
                        If ReadDataList(5).ToString = cusDOInvM.CompanyCode Then
                            .CompanyCode = cusDOInvM.CompanyCode   'For Data Checking purpose
                        Else
                            isError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Company Code: {ReadDataList(5).ToString}")
                        End If

                        If IsStockExist(.SKU, .UOM) = False Then
                            isError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Stock ID {.SKU} not found")
                        End If
                        ' The stock and UOM pair must match the sales order line given by
                        ' HostDetailNo for this company. Unlike IsRecordExist and IsSOExist,
                        ' CheckSameStock lets query exceptions propagate.
                        If CheckSameStock(.HostHeaderNo, .HostDetailNo, .SKU, .UOM) = False Then
                            isError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Stock ID {.SKU} and UOM {.UOM} does not match in SO Document {.HostHeaderNo} in Item No {.HostDetailNo}")
                        End If

                        ' Shipped quantity, together with earlier lines of this file for the same
                        ' sales order line, may not exceed what is still open on that line.
                        Dim strQtyKey As String = .HostHeaderNo & ";" & .HostDetailNo.ToString
                        Dim decPrevQty As Decimal = 0D
                        dictShippedQty.TryGetValue(strQtyKey, decPrevQty)
                        dictShippedQty(strQtyKey) = decPrevQty + .ShippedQty
                        If CheckBalanceQuantity("Sales Order", .HostHeaderNo, .HostDetailNo, decPrevQty + .ShippedQty) = False Then
                            isError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Item Quantity exceeded Balance Quantity in SO Document {.HostHeaderNo}, Item No {.HostDetailNo}")
                        End If

                        ' Header totals grow with each line: the sales order unit price times the
                        ' shipped quantity, passed through DoRoundOffPrice, plus the line's
                        ' discount. Example: unit price 2.50 and quantity 4 add
                        ' DoRoundOffPrice(10.00).
                        cusDOInvM.TotalPrice += DoRoundOffPrice(GetMatchingItemPrice(.HostHeaderNo, .HostDetailNo, .SKU, .UOM) * .ShippedQty)
                        cusDOInvM.TotalDiscount += .DiscountAmount
                    End With

                    If Not isError Then
                        ' Do Insert Detail record
                        Dim sqlCmd As SymeTra

                        ' The delivery order line carries HostHeaderNo and DiscountAmount, while
                        ' the invoice line below takes neither. ItemNo is the running position in
                        ' the file, whereas HostDetailNo points at the sales order line.
                        sqlCmd = New SymeTra($"EXEC [{strStoreProcName_DetailData_DO}] @SONo#s, @HostHeaderNo#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, @SKU#s, @Fullname#s, @ShippedQty#n, @UOM#s, @DiscountAmount#n, @AcCompanyID#s, @AcUserID#s")

                        With cusDOInvD
                            sqlCmd.SetParameter("SONo", .SONo, True)
                            sqlCmd.SetParameter("HostHeaderNo", .HostHeaderNo, True)
                            sqlCmd.SetParameter("CompanyCode", .CompanyCode, True)
                            sqlCmd.SetParameter("ItemNo", intItemNo)

                            sqlCmd.SetParameter("HostDetailNo", .HostDetailNo)
                            sqlCmd.SetParameter("SKU", .SKU, True)
                            sqlCmd.SetParameter("Fullname", .Fullname, True)
                            sqlCmd.SetParameter("ShippedQty", .ShippedQty)
                            sqlCmd.SetParameter("UOM", .UOM, True)
                            sqlCmd.SetParameter("DiscountAmount", .DiscountAmount)
                            sqlCmd.SetParameter("AcCompanyID", .AcCompanyID, True)
                            sqlCmd.SetParameter("AcUserID", .UserID, True)
                        End With

                        ' Scripts are only collected here; nothing reaches the database until the
                        ' whole file has been read and validated.
                        strSQLSyntaxDO.AppendLine(sqlCmd.GenerateScript(False))

                        sqlCmd = New SymeTra($"EXEC [{strStoreProcName_DetailData_INV}] @SONo#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, @SKU#s, @Fullname#s, @ShippedQty#n, @UOM#s, @AcCompanyID#s, @AcUserID#s")
                        With cusDOInvD
                            sqlCmd.SetParameter("SONo", .SONo, True)
                            sqlCmd.SetParameter("CompanyCode", .CompanyCode, True)
                            sqlCmd.SetParameter("ItemNo", intItemNo)

                            sqlCmd.SetParameter("HostDetailNo", .HostDetailNo)
                            sqlCmd.SetParameter("SKU", .SKU, True)
                            sqlCmd.SetParameter("Fullname", .Fullname, True)
                            sqlCmd.SetParameter("ShippedQty", .ShippedQty)
                            sqlCmd.SetParameter("UOM", .UOM, True)
                            sqlCmd.SetParameter("AcCompanyID", .AcCompanyID, True)
                            sqlCmd.SetParameter("AcUserID", .UserID, True)
                        End With

                        strSQLSyntaxINV.AppendLine(sqlCmd.GenerateScript(False))

                        ' Advances only after an accepted detail. Together with the blank-line
                        ' rule above, it decides the ItemNo of the next line.
                        intItemNo += 1

                        strNextLine = myFile.ReadLine
                    Else
                        ' Discarding both scripts and leaving isError set makes the save block
                        ' below skip this file entirely.
                        strSQLSyntaxDO.Clear()
                        strSQLSyntaxINV.Clear()
                        AddToTaskLog(tmpItem, intTotalRec, intCount, 1, ErrorLog(SyncErrorLog.ToString(), strNextLine), File.ReadAllText(tmpItem))
                        myFile.Dispose()
                        MoveFile(tmpItem, WMSBCSTaskBase.TaskStatus.Err)
                        Exit Do
                    End If
                End If
            Loop
            ' Calling Dispose again after an earlier Dispose in the error paths is harmless,
            ' because StreamReader allows repeated Dispose.
            myFile.Dispose()

            If Not isError Then
                ' Both scripts are appended together, so they are empty only when no detail was
                ' accepted: an empty or all-blank file, a non-ECOM first line, or a filtered-out
                ' company. In that case nothing is saved and the file is left in place.
                If strSQLSyntaxDO.Length > 0 AndAlso strSQLSyntaxINV.Length > 0 Then

                    SetProgressText($"Saving Document {cusDOInvM.SONo} ...")
                    Application.DoEvents()

                    ' All six steps share this transaction, so the delivery order and invoice are
                    ' stored together. The order is: delivery order master, delivery order lines,
                    ' delivery order posting, invoice master, invoice lines, invoice posting.
                    ' Commit is reached only if every step returns without an exception.
                    myTransaction = myConnection.BeginTransaction()
                    AddToDocumentMaster(cusDOInvM)
                    Dim sqlComm As New SqlCommand(strSQLSyntaxDO.ToString, myConnection)
                    sqlComm.Transaction = myTransaction
                    sqlComm.CommandType = CommandType.Text
                    ' Each command here and in the master inserts gets 600 seconds.
                    sqlComm.CommandTimeout = 10 * 60
                    sqlComm.ExecuteNonQuery()

                    Dim strPostSQLSyntax As New StringBuilder
                    Dim PostsqlCmd As SymeTra

                    ' Posting receives only the document number, the same SONo used for both the
                    ' delivery order and the invoice.
                    PostsqlCmd = New SymeTra("EXEC dbo.pfPostCusDeliveryOrder @DocumentNo#s")
                    PostsqlCmd.SetParameter("DocumentNo", cusDOInvM.SONo, True)
                    strPostSQLSyntax.AppendLine(PostsqlCmd.GenerateScript(False))

                    sqlComm = New SqlCommand(strPostSQLSyntax.ToString, myConnection)
                    sqlComm.Transaction = myTransaction
                    sqlComm.CommandType = CommandType.Text
                    sqlComm.CommandTimeout = 10 * 60
                    sqlComm.ExecuteNonQuery()

                    AddToDocumentMaster_Invoice(cusDOInvM)
                    sqlComm = New SqlCommand(strSQLSyntaxINV.ToString, myConnection)
                    sqlComm.Transaction = myTransaction
                    sqlComm.CommandType = CommandType.Text
                    sqlComm.CommandTimeout = 10 * 60
                    sqlComm.ExecuteNonQuery()

                    Dim strPostSQLSyntaxInv As New StringBuilder
                    Dim PostsqlCmdInv As SymeTra

                    PostsqlCmdInv = New SymeTra("EXEC dbo.pfPostCusInvoice @DocumentNo#s")
                    PostsqlCmdInv.SetParameter("DocumentNo", cusDOInvM.SONo, True)
                    strPostSQLSyntaxInv.AppendLine(PostsqlCmdInv.GenerateScript(False))

                    sqlComm = New SqlCommand(strPostSQLSyntaxInv.ToString, myConnection)
                    sqlComm.Transaction = myTransaction
                    sqlComm.CommandType = CommandType.Text
                    sqlComm.CommandTimeout = 10 * 60
                    sqlComm.ExecuteNonQuery()
                    myTransaction.Commit()
                    ' Add to TaskLog
                    AddToTaskLog(tmpItem, intTotalRec, intCount, 0, String.Empty, File.ReadAllText(tmpItem))
                    myFile.Dispose()
                    MoveFile(tmpItem, WMSBCSTaskBase.TaskStatus.Processed)
                End If
            End If
        Next
        Finally
            ' Runs on every exit, exceptions included, releasing the last reader and closing the
            ' shared connection.
            If myFile IsNot Nothing Then myFile.Dispose()
            myConnection.Close()
        End Try
        ' Fills the bar regardless of how many lines were actually read.
        pbarMaster.Position = pbarMaster.Properties.Maximum
    End Sub


    ''' <summary>
    ''' Looks the number up in both the delivery order and invoice master tables, since one SONo
    ''' names both documents. The result starts at True and stays True if the query throws, so any
    ''' failure counts as existing.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String) As Boolean
        IsRecordExist = True
        Try
            Using da As New SqlDataAdapter("SELECT 1 AS Result FROM AcCusDeliveryOrderM WHERE AcCusDeliveryOrderMID = @DocumentNo " & _
                                           "UNION SELECT 1 AS Result FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @DocumentNo", myConnection)
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.Parameters.AddWithValue("@DocumentNo", paramDocNum)
                Dim dt As New DataTable
                da.Fill(dt)

                If dt.Rows.Count = 0 Then
                    IsRecordExist = False
                End If
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Uses the same default-True pattern: if the query throws, the sales order is treated as
    ''' existing.
    ''' </summary>
    Private Function IsSOExist(ByVal paramDocNum As String) As Boolean
        IsSOExist = True
        Try
            Using da As New SqlDataAdapter("SELECT 1 AS Result FROM AcCusSalesOrderM WHERE AcCusSalesOrderMID = @AcCusSalesOrderMID", myConnection)
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.Parameters.AddWithValue("@AcCusSalesOrderMID", paramDocNum)
                Dim dt As New DataTable
                da.Fill(dt)

                If dt.Rows.Count = 0 Then
                    IsSOExist = False
                End If
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Matches on order, line, stock, UOM and the task's company, and returns True when any row
    ''' exists. The SQL text is built with GenerateScript rather than command parameters.
    ''' </summary>
    Private Function CheckSameStock(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Boolean
        CheckSameStock = True

        Dim sqlCmd As New SymeTra("SELECT 1 AS Result FROM AcCusSalesOrderD " & _
                                       "WHERE AcCusSalesOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n " & _
                                       "AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        sqlCmd.SetParameter("DocumentNo", paramDocNum, True)
        sqlCmd.SetParameter("ItemNo", paramLineNum)
        sqlCmd.SetParameter("AcStockID", paramStockID, True)
        sqlCmd.SetParameter("AcStockUOMID", paramUOMID, True)
        sqlCmd.SetParameter("AcCompanyID", AcCompanyID, True)
        Dim strSQLSyntax As String = sqlCmd.GenerateScript(False)

        Using da As New SqlDataAdapter(strSQLSyntax, myConnection)
            da.SelectCommand.CommandType = CommandType.Text
            Dim dt As New DataTable
            da.Fill(dt)

            If dt.Rows.Count = 0 Then
                CheckSameStock = False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Returns 0 when no line matches, and ISNULL maps a null price to 0. With several matching
    ''' rows, the last one read wins.
    ''' </summary>
    Private Function GetMatchingItemPrice(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Decimal
        GetMatchingItemPrice = 0D

        Dim sqlCmd As New SymeTra("SELECT ISNULL(ItemUnitPrice,0) AS ItemUnitPrice FROM AcCusSalesOrderD " & _
                                       "WHERE AcCusSalesOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n " & _
                                       "AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        sqlCmd.SetParameter("DocumentNo", paramDocNum, True)
        sqlCmd.SetParameter("ItemNo", paramLineNum)
        sqlCmd.SetParameter("AcStockID", paramStockID, True)
        sqlCmd.SetParameter("AcStockUOMID", paramUOMID, True)
        sqlCmd.SetParameter("AcCompanyID", AcCompanyID, True)
        Dim strSQLSyntax As String = sqlCmd.GenerateScript(False)

        Using da As New SqlDataAdapter(strSQLSyntax, myConnection)
            da.SelectCommand.CommandType = CommandType.Text
            Dim dt As New DataTable
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                GetMatchingItemPrice = CDec(dr("ItemUnitPrice"))
            Next
        End Using
    End Function

    ''' <summary>
    ''' Returns an empty string when the order is not found or has a null customer. Two orders that
    ''' both lack a customer therefore compare equal in the cross-order check of DoSyncData.
    ''' </summary>
    Private Function GetDocumentCustomerID(ByVal paramDocumentNo As String) As String
        GetDocumentCustomerID = String.Empty

        Dim sqlCmd As New SymeTra("SELECT ISNULL(AcCustomerID,'') AS AcCustomerID FROM AcCusSalesOrderM " & _
                                       "WHERE AcCusSalesOrderMID = @DocumentNo#s")
        sqlCmd.SetParameter("DocumentNo", paramDocumentNo, True)
        Dim strSQLSyntax As String = sqlCmd.GenerateScript(False)


        Using da As New SqlDataAdapter(strSQLSyntax, myConnection)
            da.SelectCommand.CommandType = CommandType.Text
            Dim dt As New DataTable
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                GetDocumentCustomerID = dr("AcCustomerID").ToString
            Next
        End Using
    End Function
    ''' <summary>
    ''' Same lookup as GetMatchingItemPrice, but for the line's discount amount; returns 0 when
    ''' nothing matches.
    ''' </summary>
    Private Function GetMatchingItemDiscountAmount(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Decimal
        GetMatchingItemDiscountAmount = 0D

        Dim sqlCmd As New SymeTra("SELECT ISNULL(ItemDiscountAmount,0) AS ItemDiscountAmount FROM AcCusSalesOrderD " & _
                                       "WHERE AcCusSalesOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n " & _
                                       "AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        sqlCmd.SetParameter("DocumentNo", paramDocNum, True)
        sqlCmd.SetParameter("ItemNo", paramLineNum)
        sqlCmd.SetParameter("AcStockID", paramStockID, True)
        sqlCmd.SetParameter("AcStockUOMID", paramUOMID, True)
        sqlCmd.SetParameter("AcCompanyID", AcCompanyID, True)
        Dim strSQLSyntax As String = sqlCmd.GenerateScript(False)

        Using da As New SqlDataAdapter(strSQLSyntax, myConnection)
            da.SelectCommand.CommandType = CommandType.Text
            Dim dt As New DataTable
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                GetMatchingItemDiscountAmount = CDec(dr("ItemDiscountAmount"))
            Next
        End Using
    End Function

    ''' <summary>
    ''' Sends every header field, including the summed totals and the file name, so it must run
    ''' after all details have been validated and added up. It also requires myTransaction to have
    ''' been begun, since the command joins it.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramCusDOInv As WMS_AcCusDO_Inv_M)
        Dim sqlCmd As New SqlCommand(strStoreProcName_MasterData_DO, myConnection)
        sqlCmd.Transaction = myTransaction
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.CommandTimeout = 10 * 60
        With paramCusDOInv
            sqlCmd.Parameters.AddWithValue("SONo", .SONo)
            sqlCmd.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
            sqlCmd.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            sqlCmd.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            sqlCmd.Parameters.AddWithValue("ShippedDt", .ShippedDt)
            sqlCmd.Parameters.AddWithValue("UserDef1", .UserDef1)
            sqlCmd.Parameters.AddWithValue("UserDef2", .UserDef2)
            sqlCmd.Parameters.AddWithValue("UserDef3", .UserDef3)
            sqlCmd.Parameters.AddWithValue("UserDef4", .UserDef4)
            sqlCmd.Parameters.AddWithValue("UserDef5", .UserDef5)
            sqlCmd.Parameters.AddWithValue("Remark", .Remark)
            sqlCmd.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            sqlCmd.Parameters.AddWithValue("TotalDiscount", .TotalDiscount)
            sqlCmd.Parameters.AddWithValue("FileName", .FileName)
            sqlCmd.Parameters.AddWithValue("AcCompanyID", .AcCompanyID)
            sqlCmd.Parameters.AddWithValue("AcUserID", .UserID)
        End With
        sqlCmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Mirrors AddToDocumentMaster with the invoice master procedure and the same values, so both
    ''' masters carry identical totals.
    ''' </summary>
    Private Sub AddToDocumentMaster_Invoice(ByVal paramCusDOInv As WMS_AcCusDO_Inv_M)
        Dim sqlCmd As New SqlCommand(strStoreProcName_MasterData_INV, myConnection)
        sqlCmd.Transaction = myTransaction
        sqlCmd.CommandType = CommandType.StoredProcedure
        sqlCmd.CommandTimeout = 10 * 60
        With paramCusDOInv
            sqlCmd.Parameters.AddWithValue("SONo", .SONo)
            sqlCmd.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
            sqlCmd.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            sqlCmd.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            sqlCmd.Parameters.AddWithValue("ShippedDt", .ShippedDt)
            sqlCmd.Parameters.AddWithValue("UserDef1", .UserDef1)
            sqlCmd.Parameters.AddWithValue("UserDef2", .UserDef2)
            sqlCmd.Parameters.AddWithValue("UserDef3", .UserDef3)
            sqlCmd.Parameters.AddWithValue("UserDef4", .UserDef4)
            sqlCmd.Parameters.AddWithValue("UserDef5", .UserDef5)
            sqlCmd.Parameters.AddWithValue("Remark", .Remark)
            sqlCmd.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            sqlCmd.Parameters.AddWithValue("TotalDiscount", .TotalDiscount)
            sqlCmd.Parameters.AddWithValue("FileName", .FileName)
            sqlCmd.Parameters.AddWithValue("AcCompanyID", .AcCompanyID)
            sqlCmd.Parameters.AddWithValue("AcUserID", .UserID)
        End With
        sqlCmd.ExecuteNonQuery()
    End Sub
End Class

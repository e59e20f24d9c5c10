' Imports customer delivery order files (*.do) from the import folder and turns each one into a
' delivery order and a matching invoice, both keyed by the file's document number. DoSyncData
' first resolves the stored procedure names, then reads each file's semicolon-separated lines. The
' first non-blank line fills a shared header, and every line, including that first one, becomes a
' detail after checks against the sales order tables made through the private lookup functions.
' Detail inserts are collected as script text and run only after the whole file passes. The header
' inserts, detail batches and two posting procedures then run in one transaction on the class's
' shared connection.
Imports System.Data.SqlClient
Imports System.Text

Public Class WMSBCSTaskRun_Import_Customer_DO_Inv
    Inherits ValbeRo.WMSBCSTaskBase

    ''' <summary>
    ''' Opened at the start of DoSyncData and closed in its Finally. Every lookup function and both
    ''' header inserts run on this connection, so they can only be called while DoSyncData is
    ''' running.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Holds a transaction only while a file is being saved and is reset to Nothing afterwards. The
    ''' header insert methods attach it to their commands, so lookups made during line parsing run
    ''' outside any transaction.
    ''' </summary>
    Private myTransaction As SqlTransaction
    ''' <summary>
    ''' These four names are starting values. DoSyncData replaces each one with the result of
    ''' GetWMSTaskStoredProcName, passing the current value in as the third argument.
    ''' </summary>
    Private strStoreProcName_MasterData_DO As String = "pfWMSBCSImportCusDeliveryOrderM"
    Private strStoreProcName_DetailData_DO As String = "pfWMSBCSImportCusDeliveryOrderD"

    Private strStoreProcName_MasterData_INV As String = "pfWMSBCSImportCusInvoiceM"
    Private strStoreProcName_DetailData_INV As String = "pfWMSBCSImportCusInvoiceD"

    ''' <summary>
    ''' Only delegates to the base class; the import work itself happens in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As ValbeRo.WMSBCSTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        ' The task identifier is converted to a string and used as the lookup key when DoSyncData
        ' resolves the stored procedure names.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_DO_INV
    End Sub

    ''' <summary>
    ''' Processes every .do file in the top level of ImportPath, one after another. Each file is
    ''' either saved in full or rejected in full; no file is ever partly saved. An exception thrown
    ''' while saving propagates out of this method, and the outer Finally still closes the
    ''' connection.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        Dim strFlagMasterData_DO As String = "MasterData_DO"
        Dim strFlagDetailData_DO As String = "DetailData_DO"
        ' Each lookup pairs the task identifier with a flag naming the procedure's role. Changing
        ' a flag string changes which configured name is found.
        strStoreProcName_MasterData_DO = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strFlagMasterData_DO, strStoreProcName_MasterData_DO)
        strStoreProcName_DetailData_DO = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strFlagDetailData_DO, strStoreProcName_DetailData_DO)

        Dim strFlagMasterData_INV As String = "MasterData_Invoice"
        Dim strFlagDetailData_INV As String = "DetailData_Invoice"
        strStoreProcName_MasterData_INV = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strFlagMasterData_INV, strStoreProcName_MasterData_INV)
        strStoreProcName_DetailData_INV = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strFlagDetailData_INV, strStoreProcName_DetailData_INV)

        Dim strFiles_DO() As String
        strFiles_DO = System.IO.Directory.GetFiles(ImportPath, "*.do", IO.SearchOption.TopDirectoryOnly)

        ' An empty folder still writes one log entry, with zero counts and the import message. The
        ' loop below then runs zero times.
        If strFiles_DO.Length = 0 Then
            AddToTaskLog(String.Empty, strFiles_DO.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If

        For Each strCurrentFile As String In strFiles_DO
            Dim blnIsError As Boolean = False
            ' Records where this file's messages begin in the shared error log. The error handlers
            ' below use it to pull out only this file's text for the task log.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length
            Dim stbSQL_DO As New StringBuilder
            Dim stbSQL_INV As New StringBuilder

            SetProgressText("Import Customer Delivery Order and Invoice...")
            Dim Record_Processed As Integer = 0
            ' Counts every physical line, blank lines included, so the progress bar reaches its
            ' maximum only when every line has been read.
            Dim Record_Total As Integer = System.IO.File.ReadAllLines(strCurrentFile).Length
            pbarMaster.Properties.Maximum = Record_Total
            pbarMaster.Position = 0

            Dim sR_DO As New System.IO.StreamReader(strCurrentFile, System.Text.Encoding.UTF8)
            Try
            Dim strReadLine As String
            Dim intCurrentLineNum As Integer = 1
            ' Maps each sales order number seen in this file to its customer ID. It is seeded from
            ' the header line and later used to require the same customer on every line.
            Dim dicCheckCustomerID As New Dictionary(Of String, String)
            ' Keyed by "salesOrder;itemNo" and holding the running shipped total for that key. A
            ' sales order line split across several file lines is therefore checked against its
            ' balance using the sum of those lines.
            Dim dicShippedQty As New Dictionary(Of String, Decimal)

            strReadLine = sR_DO.ReadLine

            ' One header object per file. It collects the first line's fields, and while the lines
            ' are read it accumulates TotalPrice and TotalDiscount.
            Dim ListWMS_AcCusDO_Inv_M As New WMS_AcCusDO_Inv_M

            '================ Master and Detail File ======================
            While strReadLine IsNot Nothing
                Record_Processed += 1
                SetProgressText(String.Format("Import Customer Delivery Order and Invoice [{0} / {1}]...",
                                              Record_Processed.ToString, Record_Total.ToString))

                pbarMaster.Position += 1
                ' Lets the window repaint and respond during a long file. Other UI events can also
                ' run at this point.
                System.Windows.Forms.Application.DoEvents()

                If strReadLine = String.Empty Then
                    ' Blank lines before the first record leave the counter at 1. After that, each
                    ' blank line still advances it. Example: lines "A", "", "B" give A an ItemNo
                    ' of 1 and B an ItemNo of 3.
                    If intCurrentLineNum <> 1 Then intCurrentLineNum += 1
                    strReadLine = sR_DO.ReadLine
                    Continue While
                End If

                ' Field positions by column index: 0 document type, 1 order type, 2 document
                ' number, 3 sales order number, 4 warehouse, 5 company, 6 ship date, 7–9 ship-to,
                ' 10–14 user fields, 15 item number, 16 SKU, 17 name, 18 quantity, 19 UOM, and 20
                ' remark (read from the header line only).
                Dim strOneLine() As String = strReadLine.Split(";"c)

                ' Only ECOM lines are imported. If the first non-blank line is not ECOM, reading
                ' ends without an error, nothing is saved and the file stays in the import folder
                ' for the next run. A later non-ECOM line fails the file and is logged below.
                If strOneLine.Length < 2 OrElse strOneLine(1).ToString.ToUpper <> "ECOM" Then
                    If intCurrentLineNum = 1 Then Exit While
                    blnIsError = True
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(String.Format("Incorrect Order Type: {0}", strOneLine.ElementAtOrDefault(1)))
                End If

                ' A detail line with fewer than 20 fields, or a first line with fewer than 21, fails
                ' the file and is logged below.
                If strOneLine.Length < If(intCurrentLineNum = 1, 21, 20) Then
                    blnIsError = True
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(String.Format("Incorrect number of fields: {0}", strOneLine.Length))
                End If

                '====================== Create Data Here ===============================
                If intCurrentLineNum = 1 AndAlso Not blnIsError Then
                    ' The first non-blank line fills the header and then falls through as the
                    ' first detail line. It must have at least 21 fields because index 20 is read.
                    With ListWMS_AcCusDO_Inv_M
                        .DocumentType = strOneLine(0).ToString
                        .OrderType = strOneLine(1).ToString
                        .SONo = strOneLine(2).ToString
                        .HostHeaderNo = strOneLine(3).ToString
                        .WarehouseCode = strOneLine(4).ToString
                        .CompanyCode = strOneLine(5).ToString
                        ' The ship date must match exactly fourteen digits, year first, down to
                        ' the second. Example: 20240131154500 parses; 2024-01-31 fails, which
                        ' records a placeholder date and rejects the file.
                        If Not Date.TryParseExact(strOneLine(6).ToString, "yyyyMMddHHmmss", System.Globalization.CultureInfo.CurrentCulture, System.Globalization.DateTimeStyles.None, .ShippedDt) Then
                            .ShippedDt = New Date(1899, 1, 1)
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("{0} : {1}", "Incorrect Date format", strOneLine(6).ToString))
                        End If
                        .ShipToCode = strOneLine(7).ToString
                        .ShipToFullName = strOneLine(8).ToString
                        .SpecialInstruction = strOneLine(9).ToString
                        .UserDef1 = strOneLine(10).ToString
                        .UserDef2 = strOneLine(11).ToString
                        .UserDef3 = strOneLine(12).ToString
                        .UserDef4 = strOneLine(13).ToString
                        .UserDef5 = strOneLine(14).ToString
                        .Remark = strOneLine(20).ToString
                        .TotalPrice = 0
                        .TotalDiscount = 0
                        ' Only the file name without its extension is kept. Example: an input file
                        ' named X123.do stores X123.
                        .FileName = System.IO.Path.GetFileNameWithoutExtension(strCurrentFile)
                        .AcCompanyID = AcCompanyID
                        .UserID = "PROCESS MANAGER"

                        If IsImportFileByWMSCompanyCode = "Y" Then
                            ' When the company filter is on and the company does not match,
                            ' reading stops before any detail is queued. The file is not logged or
                            ' moved, and the save step below skips it because the builders are
                            ' empty.
                            If .CompanyCode <> WMSCompanyCode Then Exit While
                        End If

                        '====================== Validate Master Record Here =====================
                        If .SONo.Length > 20 Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                        End If
                        ' The document number becomes the key of both the new delivery order and
                        ' the new invoice, so it must not already exist in either master table. If
                        ' the lookup itself fails, this check also rejects the file.
                        If IsRecordExist(.SONo) Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Document {0} already exist", .SONo))
                        End If
                        If Not IsWarehouseExist(.WarehouseCode) Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("WarehouseCode {0} does not exist", .WarehouseCode))
                        End If
                        If Not IsSOExist(.HostHeaderNo) Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Sales Order {0} does not exist", .HostHeaderNo))
                        Else
                            ' This is the only Add made for the header line. The customer stored
                            ' here is the reference that every later sales order number in the
                            ' file is compared against.
                            dicCheckCustomerID.Add(.HostHeaderNo, GetDocumentCustomerID(.HostHeaderNo))
                        End If
                        If .Remark Is Nothing Then
                            .Remark = String.Empty
                        Else
                            ' Remarks longer than 100 characters fail the file; an empty remark is
                            ' allowed.
                            If .Remark.Length > 100 Then
                                blnIsError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine("Document Remark exceded the maximum length of 100 characters")
                            End If
                        End If
                    End With
                End If

                ' Reached for the first line once its header checks pass, and for every later
                ' non-blank line that passes the order type and field count checks.
                If Not blnIsError Then
                    '====================== Create Data Here ===============================
                    Dim ListWMS_AcCusDO_Inv_D As WMS_AcCusDO_Inv_D = New WMS_AcCusDO_Inv_D

                    With ListWMS_AcCusDO_Inv_D
                        .HostHeaderNo = strOneLine(3).ToString
                        .ShippedDt = ListWMS_AcCusDO_Inv_M.ShippedDt
                        If strOneLine(15).ToString = String.Empty Then
                            ' An empty item number falls back to the file line counter. A
                            ' non-numeric value, or a bad quantity in column 18, rejects the
                            ' file.
                            .HostDetailNo = intCurrentLineNum
                        Else
                            Try
                                .HostDetailNo = CInt(strOneLine(15).ToString)
                            Catch ex As Exception
                                blnIsError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect Item No: {0}", strOneLine(15).ToString))
                            End Try
                        End If
                        .SKU = strOneLine(16).ToString
                        .Fullname = strOneLine(17).ToString
                        ' Parsed using the current culture. Text that does not parse leaves the
                        ' quantity at zero and marks the file as failed.
                        If Not Decimal.TryParse(strOneLine(18).ToString, .ShippedQty) Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Quantity: {0}", strOneLine(18).ToString))
                        End If
                        .UOM = strOneLine(19).ToString
                        ' Returns 0 when no sales order line matches the sales order number, item
                        ' number, SKU and UOM in this company. The result is also added to the
                        ' header's TotalDiscount below.
                        .DiscountAmount = GetMatchingItemDiscountAmount(.HostHeaderNo, .HostDetailNo, .SKU, .UOM)
                        .AcCompanyID = AcCompanyID
                        .UserID = "PROCESS MANAGER"

                        '====================== Validate Detail Record Here =====================
                        If strOneLine(0).ToString <> ListWMS_AcCusDO_Inv_M.DocumentType Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", strOneLine(0).ToString))
                        Else
                            .DocumentType = ListWMS_AcCusDO_Inv_M.DocumentType
                        End If
                        If strOneLine(2).ToString <> ListWMS_AcCusDO_Inv_M.SONo Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Document No: {0}", strOneLine(2).ToString))
                        Else
                            .SONo = ListWMS_AcCusDO_Inv_M.SONo
                        End If
                        ' A line may name a sales order different from the header's. The first
                        ' time a new one appears, it must exist and belong to the same customer as
                        ' the header's sales order; after that it is found in the dictionary and
                        ' skips this check.
                        If Not dicCheckCustomerID.ContainsKey(.HostHeaderNo) Then
                            If IsSOExist(.HostHeaderNo) Then
                                Dim strCustomerID As String = String.Empty
                                ' Reads the customer ID of the header's sales order, which the
                                ' header step always stored before any detail line is reached.
                                dicCheckCustomerID.TryGetValue(ListWMS_AcCusDO_Inv_M.HostHeaderNo, strCustomerID)
                                If strCustomerID = GetDocumentCustomerID(.HostHeaderNo) Then
                                    dicCheckCustomerID.Add(.HostHeaderNo, strCustomerID)
                                Else
                                    blnIsError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Sales Order {0} contains mismatched Customer ID", .HostHeaderNo))
                                End If
                            Else
                                blnIsError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect HostHeaderNo: {0}", strOneLine(3).ToString))
                            End If
                        End If

                        If strOneLine(4).ToString <> ListWMS_AcCusDO_Inv_M.WarehouseCode Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Warehouse Code: {0}", strOneLine(4).ToString))
                        Else
                            .WarehouseCode = ListWMS_AcCusDO_Inv_M.WarehouseCode
                        End If
                        If strOneLine(5).ToString <> ListWMS_AcCusDO_Inv_M.CompanyCode Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Company Code: {0}", strOneLine(5).ToString))
                        Else
                            .CompanyCode = ListWMS_AcCusDO_Inv_M.CompanyCode
                        End If
                        If Not IsStockExist(.SKU, .UOM) Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Stock ID {0} not found", .SKU))
                        End If
                        ' The item number must point to a sales order line in this company with
                        ' exactly this SKU and UOM. An empty column 15 makes the line counter the
                        ' item number used here.
                        If Not CheckSameStock(.HostHeaderNo, .HostDetailNo, .SKU, .UOM) Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Stock ID {0} and UOM {1} does not match in SO Document {2} in Item No {3}",
                                                                  .SKU, .UOM, .HostHeaderNo, .HostDetailNo))
                        End If
                        ' Earlier lines of this file for the same sales order line count too.
                        Dim strQtyKey As String = .HostHeaderNo & ";" & .HostDetailNo.ToString
                        Dim decPrevQty As Decimal = 0D
                        dicShippedQty.TryGetValue(strQtyKey, decPrevQty)
                        ' The running total is updated before the balance check. Example: two
                        ' lines for sales order S1, item 3, with quantities 4 and 5 check 4 first
                        ' and then 9.
                        dicShippedQty(strQtyKey) = decPrevQty + .ShippedQty
                        If Not CheckBalanceQuantity("Sales Order", .HostHeaderNo, .HostDetailNo, decPrevQty + .ShippedQty) Then
                            blnIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Item Quantity exceeded Balance Quantity in SO Document {0}, Item No {1}",
                                                                  .HostHeaderNo, .HostDetailNo))
                        End If

                    End With
                    ' Adds the rounded extended price to the header. Example: a unit price of 2.50
                    ' and a quantity of 4 add the rounded value of 10.00. A missing sales order
                    ' line adds 0. This runs even for a line that has just failed.
                    ListWMS_AcCusDO_Inv_M.TotalPrice += DoRoundOffPrice(GetMatchingItemPrice(ListWMS_AcCusDO_Inv_D.HostHeaderNo, ListWMS_AcCusDO_Inv_D.HostDetailNo, ListWMS_AcCusDO_Inv_D.SKU, ListWMS_AcCusDO_Inv_D.UOM) * ListWMS_AcCusDO_Inv_D.ShippedQty)
                    ListWMS_AcCusDO_Inv_M.TotalDiscount += ListWMS_AcCusDO_Inv_D.DiscountAmount

                    If Not blnIsError Then
                        ' Builds the delivery order detail call as script text and appends it to
                        ' this file's batch. The batch runs later, as a single command inside the
                        ' save transaction.
                        Dim AddCmd_DO As New SymeTra(String.Format("EXEC [{0}] @SONo#s, @HostHeaderNo#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, " &
                                                                        "@SKU#s, @Fullname#s, @ShippedQty#n, @UOM#s, @DiscountAmount#n, @AcCompanyID#s, @AcUserID#s, @ShipDt#d", strStoreProcName_DetailData_DO))
                        With AddCmd_DO
                            .SetParameter("SONo", ListWMS_AcCusDO_Inv_D.SONo, True)
                            .SetParameter("HostHeaderNo", ListWMS_AcCusDO_Inv_D.HostHeaderNo, True)
                            .SetParameter("CompanyCode", ListWMS_AcCusDO_Inv_D.CompanyCode, True)
                            ' ItemNo is the file line counter, which includes any blank lines
                            ' after the first record; HostDetailNo is the sales order line number.
                            .SetParameter("ItemNo", intCurrentLineNum)
                            .SetParameter("HostDetailNo", ListWMS_AcCusDO_Inv_D.HostDetailNo)
                            .SetParameter("SKU", ListWMS_AcCusDO_Inv_D.SKU, True)
                            .SetParameter("Fullname", ListWMS_AcCusDO_Inv_D.Fullname, True)
                            .SetParameter("ShippedQty", ListWMS_AcCusDO_Inv_D.ShippedQty)
                            .SetParameter("UOM", ListWMS_AcCusDO_Inv_D.UOM, True)
                            .SetParameter("DiscountAmount", ListWMS_AcCusDO_Inv_D.DiscountAmount)
                            .SetParameter("AcCompanyID", ListWMS_AcCusDO_Inv_D.AcCompanyID, True)
                            .SetParameter("AcUserID", ListWMS_AcCusDO_Inv_D.UserID, True)
                            .SetParameter("ShipDt", ListWMS_AcCusDO_Inv_D.ShippedDt)
                            stbSQL_DO.AppendLine(.GenerateScript(False))
                        End With

                        ' The invoice detail call mirrors the delivery order one but omits the
                        ' sales order number, discount and ship date.
                        Dim AddCmd_INV As New SymeTra(String.Format("EXEC [{0}] @SONo#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, " &
                                                                          "@SKU#s, @Fullname#s, @ShippedQty#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData_INV))
                        With AddCmd_INV
                            .SetParameter("SONo", ListWMS_AcCusDO_Inv_D.SONo, True)
                            .SetParameter("CompanyCode", ListWMS_AcCusDO_Inv_D.CompanyCode, True)
                            .SetParameter("ItemNo", intCurrentLineNum)
                            .SetParameter("HostDetailNo", ListWMS_AcCusDO_Inv_D.HostDetailNo)
                            .SetParameter("SKU", ListWMS_AcCusDO_Inv_D.SKU, True)
                            .SetParameter("Fullname", ListWMS_AcCusDO_Inv_D.Fullname, True)
                            .SetParameter("ShippedQty", ListWMS_AcCusDO_Inv_D.ShippedQty)
                            .SetParameter("UOM", ListWMS_AcCusDO_Inv_D.UOM, True)
                            .SetParameter("AcCompanyID", ListWMS_AcCusDO_Inv_D.AcCompanyID, True)
                            .SetParameter("AcUserID", ListWMS_AcCusDO_Inv_D.UserID, True)
                            stbSQL_INV.AppendLine(.GenerateScript(False))
                        End With

                        ' Only a line that passed every check advances the counter and reads the
                        ' next line. Any failure leaves through one of the two error branches
                        ' below.
                        intCurrentLineNum += 1
                        strReadLine = sR_DO.ReadLine
                        Continue While
                    Else
                        ' Rejects the whole file: the queued scripts are discarded, this file's
                        ' error text and the failing line go to the task log, and the reader is
                        ' closed before the file is moved to the error location.
                        stbSQL_DO.Clear()
                        stbSQL_INV.Clear()
                        AddToTaskLog(strCurrentFile, Record_Total, Record_Processed, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strReadLine), System.IO.File.ReadAllText(strCurrentFile))
                        sR_DO.Dispose()
                        MoveFile(strCurrentFile, WMSBCSTaskBase.TaskStatus.Err)
                        Exit While
                    End If
                Else
                    ' The log entry holds this file's error text, the failing line and the
                    ' whole file content.
                    AddToTaskLog(strCurrentFile, Record_Total, Record_Processed, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strReadLine), System.IO.File.ReadAllText(strCurrentFile))
                    sR_DO.Dispose()
                    MoveFile(strCurrentFile, WMSBCSTaskBase.TaskStatus.Err)
                    Exit While
                End If

            End While

            ' Reached when reading ended cleanly: at the end of the file, on a non-ECOM first
            ' line, or on a company filter mismatch. Only the first of these fills the builders.
            If Not blnIsError Then
                ' The two builders are always filled together, so this test is really whether at
                ' least one detail line was queued.
                If stbSQL_DO.Length > 0 AndAlso stbSQL_INV.Length > 0 Then
                    SetProgressText(String.Format("Saving Document {0} ...", ListWMS_AcCusDO_Inv_M.SONo))
                    System.Windows.Forms.Application.DoEvents()

                    ' Order of steps: delivery order master, its lines, posting, then invoice
                    ' master, its lines, posting. Each step is keyed by SONo. The commands run in
                    ' one transaction, so an exception partway rolls back the earlier steps.
                    myTransaction = myConnection.BeginTransaction()
                    Try
                    ' TotalPrice and TotalDiscount already hold the sums from every line, because
                    ' this call runs only after the whole file has been read.
                    AddToDocumentMaster(ListWMS_AcCusDO_Inv_M)
                    Dim cmdDo As SqlCommand = New SqlCommand(stbSQL_DO.ToString, myConnection)
                    cmdDo.CommandType = CommandType.Text
                    ' Each command in the save sequence allows up to 600 seconds before it times
                    ' out.
                    cmdDo.CommandTimeout = 600
                    cmdDo.Transaction = myTransaction
                    cmdDo.ExecuteNonQuery()

                    Dim stbSQLUpdate_DO As StringBuilder = New StringBuilder
                    ' Posting runs after the delivery order master and its lines have been
                    ' inserted. It receives only the document number.
                    Dim updateCmd_DO = New SymeTra("EXEC dbo.pfPostCusDeliveryOrder @DocumentNo#s")
                    updateCmd_DO.SetParameter("DocumentNo", ListWMS_AcCusDO_Inv_M.SONo, True)
                    stbSQLUpdate_DO.AppendLine(updateCmd_DO.GenerateScript(False))

                    Dim cmdUpdate_DO As SqlCommand = New SqlCommand(stbSQLUpdate_DO.ToString, myConnection)
                    cmdUpdate_DO.CommandType = CommandType.Text
                    cmdUpdate_DO.CommandTimeout = 600
                    cmdUpdate_DO.Transaction = myTransaction
                    cmdUpdate_DO.ExecuteNonQuery()

                    ' The invoice master takes the same header values, totals included, as the
                    ' delivery order master.
                    AddToDocumentMaster_Invoice(ListWMS_AcCusDO_Inv_M)
                    Dim cmdINV As SqlCommand = New SqlCommand(stbSQL_INV.ToString, myConnection)
                    cmdINV.CommandType = CommandType.Text
                    cmdINV.CommandTimeout = 600
                    cmdINV.Transaction = myTransaction
                    cmdINV.ExecuteNonQuery()

                    Dim stbSQLUpdate_INV As StringBuilder = New StringBuilder
                    Dim updateCmd_INV = New SymeTra("EXEC dbo.pfPostCusInvoice @DocumentNo#s")
                    updateCmd_INV.SetParameter("DocumentNo", ListWMS_AcCusDO_Inv_M.SONo, True)
                    stbSQLUpdate_INV.AppendLine(updateCmd_INV.GenerateScript(False))

                    Dim cmdUpdate_INV As SqlCommand = New SqlCommand(stbSQLUpdate_INV.ToString, myConnection)
                    cmdUpdate_INV.CommandType = CommandType.Text
                    cmdUpdate_INV.CommandTimeout = 600
                    cmdUpdate_INV.Transaction = myTransaction
                    cmdUpdate_INV.ExecuteNonQuery()
                    myTransaction.Commit()
                    Catch
                        ' The rollback is skipped when the transaction no longer has a connection,
                        ' which is the case once the server has already ended it. The exception is
                        ' rethrown, so the file is neither logged nor moved.
                        If myTransaction.Connection IsNot Nothing Then myTransaction.Rollback()
                        Throw
                    Finally
                        ' Cleared on success and on failure alike, so the header insert methods
                        ' never reuse a finished transaction.
                        myTransaction = Nothing
                    End Try

                    ' A saved file is logged with zero errors and its full content, then closed
                    ' and moved to the processed location.
                    AddToTaskLog(strCurrentFile, Record_Total, Record_Processed, 0, String.Empty, System.IO.File.ReadAllText(strCurrentFile))
                    sR_DO.Dispose()

                    MoveFile(strCurrentFile, WMSBCSTaskBase.TaskStatus.Processed)
                End If
            End If
            Finally
                ' Closes the reader on every path, including one where it was already closed
                ' before a file move.
                sR_DO.Dispose()
            End Try
        Next
        Finally
            myConnection.Close()
        End Try
        ' Fills the progress bar after the last file. With no files, it is set to whatever maximum
        ' it had before.
        pbarMaster.Position = pbarMaster.Properties.Maximum
    End Sub

    ''' <summary>
    ''' Returns True when the number already keys a delivery order master or an invoice master. Any
    ''' exception is swallowed and also yields True, so a failed lookup rejects the file.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String) As Boolean
        Dim blnResult As Boolean = True

        Try
            Dim pSQL As String = "SELECT 1 AS Result FROM AcCusDeliveryOrderM WHERE AcCusDeliveryOrderMID = @DocumentNo " &
                                 "UNION " &
                                 "SELECT 1 AS Result FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @DocumentNo"

            Using mySQLAdaptor As New SqlDataAdapter(pSQL, myConnection)
                With mySQLAdaptor
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.Parameters.AddWithValue("@DocumentNo", paramDocNum)

                    Dim myDataTable As DataTable = New DataTable
                    .Fill(myDataTable)

                    ' UNION merges duplicate rows, so a hit in both tables still returns one row;
                    ' only zero rows counts as absent.
                    If myDataTable.Rows.Count = 0 Then blnResult = False
                End With
            End Using
        Catch ex As Exception

        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Checks the sales order master by its key alone, without the company filter used in the
    ''' line-level lookups. Like IsRecordExist, it returns True when the query throws.
    ''' </summary>
    Private Function IsSOExist(ByVal paramDocNum As String) As Boolean
        Dim blnResult As Boolean = True

        Try
            Dim pSQL As String = "SELECT 1 AS Result FROM AcCusSalesOrderM " &
                                 "WHERE AcCusSalesOrderMID = @AcCusSalesOrderMID"

            Using mySQLAdaptor As New SqlDataAdapter(pSQL, myConnection)
                With mySQLAdaptor
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.Parameters.AddWithValue("@AcCusSalesOrderMID", paramDocNum)

                    Dim myDataTable As New DataTable
                    .Fill(myDataTable)

                    If myDataTable.Rows.Count = 0 Then blnResult = False
                End With
            End Using
        Catch ex As Exception

        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' The SQL text is produced by SymeTra.GenerateScript from the template and the values set on
    ''' it, then run as plain text. Unlike the two functions above, a database error here propagates
    ''' to DoSyncData.
    ''' </summary>
    Private Function CheckSameStock(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Boolean
        Dim blnIsExist As Boolean = True

        Dim pSQL As New SymeTra("SELECT 1 AS Result FROM AcCusSalesOrderD WHERE AcCusSalesOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        pSQL.SetParameter("DocumentNo", paramDocNum, True)
        pSQL.SetParameter("ItemNo", paramLineNum)
        pSQL.SetParameter("AcStockID", paramStockID, True)
        pSQL.SetParameter("AcStockUOMID", paramUOMID, True)
        pSQL.SetParameter("AcCompanyID", AcCompanyID, True)
        Dim strSQL As String = pSQL.GenerateScript(False)

        Using mySQLAdaptor As New SqlDataAdapter(strSQL, myConnection)
            With mySQLAdaptor
                .SelectCommand.CommandType = CommandType.Text

                Dim myDataTable As New DataTable
                .Fill(myDataTable)

                If myDataTable.Rows.Count = 0 Then
                    blnIsExist = False
                End If
            End With
        End Using

        Return blnIsExist
    End Function

    ''' <summary>
    ''' Returns the unit price of the matching sales order line, treating a null price as 0. No
    ''' matching row gives 0; if several rows match, the last one read wins.
    ''' </summary>
    Private Function GetMatchingItemPrice(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Decimal
        Dim myResult As Decimal = 0

        Dim pSQL As New SymeTra("SELECT ISNULL(ItemUnitPrice,0) AS ItemUnitPrice FROM AcCusSalesOrderD WHERE AcCusSalesOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        pSQL.SetParameter("DocumentNo", paramDocNum, True)
        pSQL.SetParameter("ItemNo", paramLineNum)
        pSQL.SetParameter("AcStockID", paramStockID, True)
        pSQL.SetParameter("AcStockUOMID", paramUOMID, True)
        pSQL.SetParameter("AcCompanyID", AcCompanyID, True)
        Dim strSQL As String = pSQL.GenerateScript(False)

        Using mySQLAdaptor As New SqlDataAdapter(strSQL, myConnection)
            With mySQLAdaptor
                .SelectCommand.CommandType = CommandType.Text

                Dim myDataTable As New DataTable
                .Fill(myDataTable)

                For Each DR As DataRow In myDataTable.Rows
                    myResult = CDec(DR.Item("ItemUnitPrice"))
                Next
            End With
        End Using

        Return myResult
    End Function

    ''' <summary>
    ''' Returns an empty string both when the sales order is missing and when its customer is null.
    ''' Two such orders would therefore compare as the same customer.
    ''' </summary>
    Private Function GetDocumentCustomerID(ByVal paramDocumentNo As String) As String
        Dim myResult As String = String.Empty

        Dim mySQL As New SymeTra("SELECT ISNULL(AcCustomerID,'') AS AcCustomerID FROM AcCusSalesOrderM WHERE AcCusSalesOrderMID = @DocumentNo#s")
        mySQL.SetParameter("DocumentNo", paramDocumentNo, True)
        Dim strSQL As String = mySQL.GenerateScript(False)

        Using mySQLAdapter As New SqlDataAdapter(strSQL, myConnection)

            With mySQLAdapter
                .SelectCommand.CommandType = CommandType.Text

                Dim myDataTable As New DataTable
                .Fill(myDataTable)

                For Each DR As DataRow In myDataTable.Rows
                    myResult = DR.Item("AcCustomerID").ToString
                Next
            End With

        End Using

        Return myResult
    End Function

    ''' <summary>
    ''' Works the same way as GetMatchingItemPrice but reads the line discount amount: a null amount
    ''' is 0, a missing row gives 0, and the last row read wins.
    ''' </summary>
    Private Function GetMatchingItemDiscountAmount(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Decimal
        Dim myResult As Decimal = 0

        Dim pSQL As New SymeTra("SELECT ISNULL(ItemDiscountAmount,0) AS ItemDiscountAmount FROM AcCusSalesOrderD WHERE AcCusSalesOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        pSQL.SetParameter("DocumentNo", paramDocNum, True)
        pSQL.SetParameter("ItemNo", paramLineNum)
        pSQL.SetParameter("AcStockID", paramStockID, True)
        pSQL.SetParameter("AcStockUOMID", paramUOMID, True)
        pSQL.SetParameter("AcCompanyID", AcCompanyID, True)
        Dim strSQL As String = pSQL.GenerateScript(False)

        Using mySQLAdaptor As New SqlDataAdapter(strSQL, myConnection)
            With mySQLAdaptor
                .SelectCommand.CommandType = CommandType.Text

                Dim myDataTable As New DataTable
                .Fill(myDataTable)

                For Each DR As DataRow In myDataTable.Rows
                    myResult = CDec(DR.Item("ItemDiscountAmount"))
                Next
            End With
        End Using

        Return myResult
    End Function

    ''' <summary>
    ''' Calls the resolved delivery order master procedure inside the current transaction. It must
    ''' be called after BeginTransaction and after all lines have been read, because it sends the
    ''' accumulated totals.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramCusDOInv As WMS_AcCusDO_Inv_M)
        Dim addCmd As New SqlCommand(strStoreProcName_MasterData_DO, myConnection)
        addCmd.Transaction = myTransaction
        With addCmd
            With paramCusDOInv
                addCmd.Parameters.AddWithValue("SONo", .SONo)
                addCmd.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
                addCmd.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
                addCmd.Parameters.AddWithValue("CompanyCode", .CompanyCode)
                addCmd.Parameters.AddWithValue("ShippedDt", .ShippedDt)
                addCmd.Parameters.AddWithValue("UserDef1", .UserDef1)
                addCmd.Parameters.AddWithValue("UserDef2", .UserDef2)
                addCmd.Parameters.AddWithValue("UserDef3", .UserDef3)
                addCmd.Parameters.AddWithValue("UserDef4", .UserDef4)
                addCmd.Parameters.AddWithValue("UserDef5", .UserDef5)
                addCmd.Parameters.AddWithValue("Remark", .Remark)
                addCmd.Parameters.AddWithValue("TotalPrice", .TotalPrice)
                addCmd.Parameters.AddWithValue("TotalDiscount", .TotalDiscount)
                addCmd.Parameters.AddWithValue("FileName", .FileName)
                addCmd.Parameters.AddWithValue("AcCompanyID", .AcCompanyID)
                addCmd.Parameters.AddWithValue("AcUserID", .UserID)
            End With

            .CommandType = CommandType.StoredProcedure
            .CommandTimeout = 600
            .ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' Identical to AddToDocumentMaster apart from the procedure name, so the invoice master
    ''' receives exactly the same header values.
    ''' </summary>
    Private Sub AddToDocumentMaster_Invoice(ByVal paramCusDOInv As WMS_AcCusDO_Inv_M)
        Dim addCmd As New SqlCommand(strStoreProcName_MasterData_INV, myConnection)
        addCmd.Transaction = myTransaction
        With addCmd
            With paramCusDOInv
                addCmd.Parameters.AddWithValue("SONo", .SONo)
                addCmd.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
                addCmd.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
                addCmd.Parameters.AddWithValue("CompanyCode", .CompanyCode)
                addCmd.Parameters.AddWithValue("ShippedDt", .ShippedDt)
                addCmd.Parameters.AddWithValue("UserDef1", .UserDef1)
                addCmd.Parameters.AddWithValue("UserDef2", .UserDef2)
                addCmd.Parameters.AddWithValue("UserDef3", .UserDef3)
                addCmd.Parameters.AddWithValue("UserDef4", .UserDef4)
                addCmd.Parameters.AddWithValue("UserDef5", .UserDef5)
                addCmd.Parameters.AddWithValue("Remark", .Remark)
                addCmd.Parameters.AddWithValue("TotalPrice", .TotalPrice)
                addCmd.Parameters.AddWithValue("TotalDiscount", .TotalDiscount)
                addCmd.Parameters.AddWithValue("FileName", .FileName)
                addCmd.Parameters.AddWithValue("AcCompanyID", .AcCompanyID)
                addCmd.Parameters.AddWithValue("AcUserID", .UserID)
            End With

            .CommandType = CommandType.StoredProcedure
            .CommandTimeout = 600
            .ExecuteNonQuery()
        End With
    End Sub

End Class

' Imports semicolon-delimited .gi files from the import folder as customer delivery orders, each
' paired with an invoice, against purchase requisitions held in another database. DoSyncData reads
' each file line by line. The first DO line fills one master record, which is checked against the
' WMS tables and against the database named in field 14. Every line, the first included, is
' checked as a detail and rendered into DO and invoice detail scripts, while PR receivable detail
' inserts are collected in sbPRReceivableD. Only a file that passes every check opens a
' transaction on the shared connection, runs the master, detail, post, PR receivable and match
' steps in order, commits, and is moved to the processed location.
Imports ValbeRo.WMSBCSTaskBase
Imports System.Data.SqlClient
Imports System.IO

Public Class WMSBCSTaskRun_Import_Customer_DO_Interco
    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Collects INSERT scripts for PR receivable detail rows while a file is parsed, one per
    ''' accepted line at most, and DoSyncData runs them inside the save transaction. It is cleared
    ''' at the start of each file, so scripts never carry over between files.
    ''' </summary>
    Dim sbPRReceivableD As New Text.StringBuilder

    ''' <summary>
    ''' Opened by DoSyncData and used by every query helper. The helpers never open it themselves,
    ''' so they may only be called while DoSyncData holds it open.
    ''' </summary>
    Dim myConnection As New SqlConnection
    ''' <summary>
    ''' Set by BeginTransaction in DoSyncData before the save steps. Any command run on myConnection
    ''' while this transaction is open must carry it, which is why the helpers called during saving
    ''' assign it.
    ''' </summary>
    Dim myTransaction As SqlTransaction

    ''' <summary>
    ''' Default procedure names. DoSyncData passes each one to GetWMSTaskStoredProcName together
    ''' with this task's ID and a task code, and the returned name replaces it before any file is
    ''' read.
    ''' </summary>
    Dim strStoreProcName_MasterData_DO As String = "pfWMSBCSImportCusDeliveryOrderIntercoM"
    Dim strStoreProcName_DetailData_DO As String = "pfWMSBCSImportCusDeliveryOrderIntercoD"
    Dim strStoreProcName_MasterData_INV As String = "pfWMSBCSImportCusInvoiceM"
    Dim strStoreProcName_DetailData_INV As String = "pfWMSBCSImportCusInvoiceIntercoD"

    ''' <summary>
    ''' Adds no behaviour of its own; all work happens in the base call.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As WMSBCSTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' This task ID, converted to a string, is the first argument of every
        ' GetWMSTaskStoredProcName lookup in DoSyncData.
        AcWMSBCSTaskMID = WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_DO_INTERCO
    End Sub

    ''' <summary>
    ''' An exception that no helper catches leaves DoSyncData through the Finally, which closes the
    ''' connection, and the remaining files are not processed in that run. Examples are a line with
    ''' too few fields, a non-numeric item number, or a failed save.
    ''' </summary>
    Protected Overrides Sub DoSyncData()

        MyBase.DoSyncData()

        ' Opened once for the whole run. It is closed after the last file, or when an exception
        ' from any file ends the run.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        Dim strMasterDataDONTaskCode As String = "MasterData_DO"
        Dim strDetailDataDONTaskCode As String = "DetailData_DO"
        ' The current field value is passed as the third argument and the result overwrites it.
        ' The procedure names used by both AddToDocumentMaster methods and by the detail scripts
        ' therefore come from this lookup.
        strStoreProcName_MasterData_DO = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strMasterDataDONTaskCode, strStoreProcName_MasterData_DO)
        strStoreProcName_DetailData_DO = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strDetailDataDONTaskCode, strStoreProcName_DetailData_DO)

        Dim strMasterDataINVTaskCode As String = "MasterData_Invoice"
        Dim strDetailDataINVTaskCode As String = "DetailData_Invoice"
        strStoreProcName_MasterData_INV = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strMasterDataINVTaskCode, strStoreProcName_MasterData_INV)
        strStoreProcName_DetailData_INV = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strDetailDataINVTaskCode, strStoreProcName_DetailData_INV)

        ' Only files with the .gi extension directly inside ImportPath are read, in the order
        ' GetFiles returns them.
        Dim strFiles() As String = IO.Directory.GetFiles(ImportPath, "*.gi", SearchOption.TopDirectoryOnly)

        ' An empty folder writes one task log entry with Err_Msg_Import and zero counts, and the
        ' loop below then does nothing.
        If strFiles.Length = 0 Then
            AddToTaskLog(String.Empty, strFiles.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If

        For Each strFile In strFiles
            ' hasError, the two detail builders and dictGR are created again for each file, so a
            ' rejected file does not affect the next one.
            Dim hasError As Boolean = False
            Dim sbDocumentDetail As New Text.StringBuilder
            Dim sbInvDetail As New Text.StringBuilder

            sbPRReceivableD.Clear()

            SetProgressText("Import Customer Delivery Order and Invoice...")

            Dim ctrRowIndex As Integer = 0
            ' ReadAllLines reads the whole file once only to size the progress bar, and the
            ' StreamReader below reads it again for processing. Blank lines count toward totalRows
            ' too.
            Dim totalRows As Integer = File.ReadAllLines(strFile).Length

            pbarMaster.Properties.Maximum = totalRows
            pbarMaster.Position = 0

            ' Lines are read as UTF-8.
            Dim streamFile As New StreamReader(strFile, Text.Encoding.UTF8)
            Dim strLine As String
            ' itemNo has two roles. While it is 1 the master is not yet built, and its value is
            ' the ItemNo written to each detail row.
            Dim itemNo As Integer = 1
            ' Holds each purchase requisition number already confirmed to exist, so IsPRExist runs
            ' once per distinct HostHeaderNo. The values are never read.
            Dim dictGR As New Dictionary(Of String, String)

            strLine = streamFile.ReadLine

            Dim masterRecord As New WMS_AcCusDeliveryOrderM

            Do Until strLine Is Nothing
                ctrRowIndex += 1
                SetProgressText(String.Format("Import Delivery Order [{0} / {1}]...", ctrRowIndex.ToString, totalRows.ToString))
                pbarMaster.Position += 1

                ' Processes pending window messages so the progress text and bar repaint while a
                ' long file is read.
                Application.DoEvents()

                ' A blank line is skipped without validation. Before the first data line itemNo
                ' stays 1, so the master is still built from the first DO line. After that, a
                ' blank line uses up an item number: lines for items 1 and 2, then a blank, then a
                ' line that is stored as item 4.
                If strLine = String.Empty Then
                    If itemNo <> 1 Then
                        itemNo += 1
                    End If
                    strLine = streamFile.ReadLine
                Else
                    ' Fields are read by position: 0 document type, 1 order type, 2 document
                    ' number, 3 PR number, 4 warehouse, 5 company, 6 shipped date, 7 FromLoc, 8
                    ' ShipToCode, 9 PR line number, 10 SKU, 11 name, 12 quantity, 13 UOM, and 14
                    ' to 18 user-defined values, with 14 used as the PR database name. The first
                    ' line needs 19 fields and later lines need 14; fewer throws and ends the run.
                    Dim arrFile() As String = strLine.Split(";"c)
                    ' A line whose first field is not DO, in any letter case, stops reading the
                    ' file. Details already accepted stay in the builders, so the file is saved
                    ' with those lines only. If it is the first data line, nothing is collected,
                    ' and the file stays in the import folder with no log entry.
                    If arrFile(0).ToString.ToUpper <> "DO" Then
                        Exit Do
                    End If

                    ' Only the first data line builds the master, and its header fields become the
                    ' expected values for every later line. The checks after the company filter
                    ' all run even when one fails, so the error log lists every header problem at
                    ' once.
                    If itemNo = 1 Then
                        With masterRecord
                            .DocumentType = arrFile(0).ToString
                            .OrderType = arrFile(1).ToString
                            .SONo = arrFile(2).ToString
                            .HostHeaderNo = arrFile(3).ToString
                            .WarehouseCode = arrFile(4).ToString
                            .CompanyCode = arrFile(5).ToString
                            ' ShippedDt must match the 14-digit yyyyMMddHHmmss pattern exactly. On
                            ' failure it is set to the fixed value below and the file is marked
                            ' failed.
                            If Date.TryParseExact(arrFile(6).ToString, "yyyyMMddHHmmss", Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, .ShippedDt) = False Then
                                .ShippedDt = New Date(1899, 1, 1)
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("{0} : {1}", "Incorrect Date format", arrFile(6).ToString))
                            End If
                            .FromLoc = arrFile(7).ToString
                            .ShipToCode = arrFile(8).ToString
                            .UserDef1 = arrFile(14).ToString
                            .UserDef2 = arrFile(15).ToString
                            .UserDef3 = arrFile(16).ToString
                            .UserDef4 = arrFile(17).ToString
                            .UserDef5 = arrFile(18).ToString
                            .TotalCost = 0
                            .TotalPrice = 0
                            ' FileName keeps only the file name, without folder or extension, and
                            ' is passed to both master procedures.
                            .FileName = Path.GetFileNameWithoutExtension(strFile)
                            .AcCompanyID = AcCompanyID
                            .UserID = "PROCESS MANAGER"

                            ' With the company filter on, a file for another company stops here
                            ' before any detail is collected. It is neither saved, logged nor
                            ' moved, so it is read again on the next run.
                            If IsImportFileByWMSCompanyCode = "Y" Then
                                If .CompanyCode <> WMSCompanyCode Then
                                    Exit Do
                                End If
                            End If

                            ' A number longer than 20 characters fails the file, but it is still
                            ' used by the checks below.
                            If .SONo.Length > 20 Then
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("{0}", "Document Number exceded the maximum length of 20 characters"))
                            End If

                            ' IsRecordExist checks both the delivery order and the invoice tables,
                            ' because a saved file creates both documents under this number.
                            If IsRecordExist(.SONo) Then
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Document {0} already exist", .SONo))
                            End If

                            ' WarehouseCode and FromLoc must both pass IsWarehouseExist, and
                            ' FromLoc must also pass IsLocationExist.
                            If IsWarehouseExist(.WarehouseCode) = False Then
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("WarehouseCode {0} does not exist in WMS Location", .WarehouseCode))
                            End If

                            If IsWarehouseExist(.FromLoc) = False Then
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Ship To Location {0} does not exist in WMS Location", .FromLoc))
                            End If

                            If IsLocationExist(.FromLoc) = False Then
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Ship From Location {0} does not exist", .FromLoc))
                            End If

                            ' UserDef1 names the PR database. It must be registered as a source
                            ' database in the goods issue mapping, and ShipToCode must be one of
                            ' that mapping's locations for the same database.
                            If IsDatabaseExist(.UserDef1) = False Then
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Database {0} does not exist in WMS Goods Issue Mapping", .UserDef1))
                            End If

                            If IsWMSMappingLocationExist(.ShipToCode, .UserDef1) = False Then
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Ship To Code {0} not found in WMS Goods Issue Mapping for database {1}", .ShipToCode, .UserDef1))
                            End If

                            ' This runs only on the first data line, when dictGR is still empty,
                            ' so Add never meets a duplicate key.
                            If IsPRExist(.UserDef1, .HostHeaderNo) = False Then
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Purchase Requisition {0} does not exist in Database {1}", .HostHeaderNo, .UserDef1))
                            Else
                                dictGR.Add(.HostHeaderNo, String.Empty)
                            End If

                        End With
                    End If

                    ' If any header check failed, the first line is not processed as a detail, and
                    ' the Else branch below logs the error and moves the file.
                    If hasError = False Then
                        ' Every accepted line becomes a detail record. HostHeaderNo comes from the
                        ' line itself, so the lines of one file may reference different PRs within
                        ' the same database.
                        Dim detailRecord As New WMS_AcCusDeliveryOrderD
                        With detailRecord
                            .HostHeaderNo = arrFile(3).ToString
                            .ShippedDt = masterRecord.ShippedDt
                            .ItemNo = itemNo
                            ' CInt and Convert.ToDecimal throw on non-numeric text, and the
                            ' exception is not caught here, so it ends the run. ToDecimal parses
                            ' using the current culture's decimal separator.
                            .HostDetailNo = CInt(arrFile(9).ToString)
                            .SKU = arrFile(10).ToString
                            .Fullname = arrFile(11).ToString
                            .ShippedQty = Convert.ToDecimal(arrFile(12).ToString)
                            .UOM = arrFile(13).ToString
                            .AcCompanyID = AcCompanyID
                            .UserID = "PROCESS MANAGER"

                            ' The earlier check already required DO in any case, so this
                            ' comparison catches a later line whose type differs from the first
                            ' only in case, such as do after DO.
                            If arrFile(0).ToString = masterRecord.DocumentType Then
                                .DocumentType = masterRecord.DocumentType
                            Else
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", arrFile(0).ToString))
                            End If

                            ' Every line must carry the same document number and company code as
                            ' the first line.
                            If arrFile(2).ToString = masterRecord.SONo Then
                                .SONo = masterRecord.SONo
                            Else
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect Document No: {0}", arrFile(2).ToString))
                            End If

                            ' A PR number not seen before is checked once in the master's database
                            ' and then cached; a repeated number skips the query.
                            If dictGR.ContainsKey(.HostHeaderNo) = False Then
                                If IsPRExist(masterRecord.UserDef1, .HostHeaderNo) Then
                                    dictGR.Add(.HostHeaderNo, String.Empty)
                                Else
                                    hasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Purchase Requisition {0} does not exist in Database {1}", .HostHeaderNo, masterRecord.UserDef1))
                                End If
                            End If

                            If arrFile(5).ToString = masterRecord.CompanyCode Then
                                .CompanyCode = masterRecord.CompanyCode
                            Else
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Incorrect Company Code: {0}", arrFile(5).ToString))
                            End If

                            If IsStockExist(.SKU, .UOM) = False Then
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Stock ID {0} not found", .SKU))
                            End If

                            ' HostDetailNo is the line number within the PR, and that PR line must
                            ' hold the same SKU and UOM.
                            If CheckSameStock(masterRecord.UserDef1, .HostHeaderNo, .HostDetailNo, .SKU, .UOM) = False Then
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Stock ID {0} and UOM {1} does not match in PR Document {2} in Item No {3}", .SKU, .UOM, .HostHeaderNo, .HostDetailNo))
                            End If

                            ' The shipped quantity must not exceed the remaining balance of that
                            ' PR line. A balance of 10 accepts a quantity of 10 and rejects 12.
                            If CheckSubsidiaryBalanceQuantity(masterRecord.UserDef1, "Purchase Requisition", .HostHeaderNo, .HostDetailNo, .ShippedQty) = False Then
                                hasError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Item Quantity exceeded Balance Quantity in PR Document {0}, Item No {1}", .HostHeaderNo, .HostDetailNo))
                            End If

                            ' Each line's cost and price are rounded before being added, so the
                            ' totals are sums of rounded line amounts. A line with no price row
                            ' adds 0. These totals also grow for a failed line, but a failure ends
                            ' the file and the master is then never saved.
                            masterRecord.TotalCost += DoRoundOffPrice(GetStockCost(.SKU, .UOM) * .ShippedQty)
                            masterRecord.TotalPrice += DoRoundOffPrice(GetMatchingItemPrice(.SKU, .UOM) * .ShippedQty)

                            ' Each accepted line adds one DO detail script, one invoice detail
                            ' script with the same parameters, and possibly one PR receivable
                            ' detail insert. Nothing is written to the database yet.
                            If hasError = False Then
                                ' GenerateScript turns the command and its parameters into script
                                ' text. The scripts for all lines are joined into one batch, which
                                ' DoSyncData runs inside the transaction.
                                Dim cmdDetail As New SymeTra(String.Format("EXEC [{0}] @SONo#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, @SKU#s, @Fullname#s, @ShippedQty#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData_DO))
                                With cmdDetail
                                    .SetParameter("SONo", detailRecord.SONo, True)
                                    .SetParameter("CompanyCode", detailRecord.CompanyCode, True)
                                    .SetParameter("ItemNo", detailRecord.ItemNo)
                                    .SetParameter("HostDetailNo", detailRecord.HostDetailNo)
                                    .SetParameter("SKU", detailRecord.SKU, True)
                                    .SetParameter("Fullname", detailRecord.Fullname, True)
                                    .SetParameter("ShippedQty", detailRecord.ShippedQty)
                                    .SetParameter("UOM", detailRecord.UOM, True)
                                    .SetParameter("AcCompanyID", detailRecord.AcCompanyID, True)
                                    .SetParameter("AcUserID", detailRecord.UserID, True)
                                End With

                                sbDocumentDetail.AppendLine(cmdDetail.GenerateScript(False))

                                Dim cmdInvDetail As New SymeTra(String.Format("EXEC [{0}] @SONo#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, @SKU#s, @Fullname#s, @ShippedQty#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData_INV))
                                With cmdInvDetail
                                    .SetParameter("SONo", detailRecord.SONo, True)
                                    .SetParameter("CompanyCode", detailRecord.CompanyCode, True)
                                    .SetParameter("ItemNo", detailRecord.ItemNo)
                                    .SetParameter("HostDetailNo", detailRecord.HostDetailNo)
                                    .SetParameter("SKU", detailRecord.SKU, True)
                                    .SetParameter("Fullname", detailRecord.Fullname, True)
                                    .SetParameter("ShippedQty", detailRecord.ShippedQty)
                                    .SetParameter("UOM", detailRecord.UOM, True)
                                    .SetParameter("AcCompanyID", detailRecord.AcCompanyID, True)
                                    .SetParameter("AcUserID", detailRecord.UserID, True)
                                End With
                                sbInvDetail.AppendLine(cmdInvDetail.GenerateScript(False))

                                ' Called while the file is being read, before BeginTransaction.
                                ' Its lookup does not assign myTransaction, and that works only
                                ' while no transaction is open on the connection.
                                DoAddToPRReceivableDetail(detailRecord, masterRecord.UserDef1)
                                ' itemNo advances only for accepted lines, so stored item numbers
                                ' follow file order, shifted only by blank lines.
                                itemNo += 1
                                strLine = streamFile.ReadLine()
                            Else
                                ' A failed line discards everything collected so far and writes
                                ' the error log, with the failing line and the full file text. The
                                ' reader is closed so the file handle is released before MoveFile
                                ' sends the file to the error location.
                                sbDocumentDetail.Clear()
                                sbInvDetail.Clear()
                                AddToTaskLog(strFile, totalRows, ctrRowIndex, 1, ErrorLog(SyncErrorLog.ToString, strLine), File.ReadAllText(strFile))
                                streamFile.Dispose()
                                MoveFile(strFile, TaskStatus.Err)
                                Exit Do
                            End If
                        End With
                    Else
                        ' Reached when the header checks on the first line failed, and handled the
                        ' same way as a failed detail line.
                        AddToTaskLog(strFile, totalRows, ctrRowIndex, 1, ErrorLog(SyncErrorLog.ToString, strLine), File.ReadAllText(strFile))
                        streamFile.Dispose()
                        MoveFile(strFile, TaskStatus.Err)
                        Exit Do
                    End If

                End If

            Loop
            ' Also reached after the error branches above, which have already closed the reader.
            streamFile.Dispose()

            ' Runs only when every line passed and at least one detail was collected. Each step
            ' below is a separate command on the shared connection, all in one transaction. An
            ' exception partway is rolled back when the connection closes and leaves the file in
            ' the import folder.
            If hasError = False AndAlso sbDocumentDetail.Length > 0 Then
                SetProgressText(String.Format("Saving Document {0} ...", masterRecord.SONo))

                Application.DoEvents()

                ' The transaction starts only after the whole file is validated. The validation
                ' queries therefore run outside it, and a rejected file never opens one.
                myTransaction = myConnection.BeginTransaction()
                ' The master goes first, through the configured DO master procedure, followed by
                ' the batched detail script.
                AddToDocumentMaster(masterRecord)
                Dim cmdExecMaster As New SqlCommand(sbDocumentDetail.ToString, myConnection, myTransaction)
                cmdExecMaster.CommandType = CommandType.Text
                cmdExecMaster.CommandTimeout = 600
                cmdExecMaster.ExecuteNonQuery()

                Dim sbPostData As New Text.StringBuilder
                ' The delivery order is posted after its master and detail rows are written,
                ' within the same transaction.
                Dim cmdPostDO As New SymeTra("EXEC dbo.pfPostCusDeliveryOrder @DocumentNo#s")
                With cmdPostDO
                    .SetParameter("DocumentNo", masterRecord.SONo, True)
                End With

                sbPostData.AppendLine(cmdPostDO.GenerateScript(False))

                Dim CmdExecPost As New SqlCommand(sbPostData.ToString, myConnection, myTransaction)
                CmdExecPost.CommandType = CommandType.Text
                CmdExecPost.CommandTimeout = 600
                CmdExecPost.ExecuteNonQuery()

                'Invoice 
                AddToDocumentMaster_Invoice(masterRecord)
                ' The invoice uses the same master record and document number as the delivery
                ' order, with the invoice detail batch built alongside the DO details.
                Dim cmdExecInvDetail As New SqlCommand(sbInvDetail.ToString, myConnection, myTransaction)
                cmdExecInvDetail.CommandType = CommandType.Text
                cmdExecInvDetail.CommandTimeout = 600
                cmdExecInvDetail.ExecuteNonQuery()

                Dim sbPostInvData As New Text.StringBuilder
                Dim cmdPostInv As New SymeTra("EXEC dbo.pfPostCusInvoice @DocumentNo#s")
                With cmdPostInv
                    .SetParameter("DocumentNo", masterRecord.SONo, True)
                End With

                sbPostInvData.AppendLine(cmdPostInv.GenerateScript(False))

                Dim CmdExecInvPost As New SqlCommand(sbPostInvData.ToString, myConnection, myTransaction)
                CmdExecInvPost.CommandType = CommandType.Text
                CmdExecInvPost.CommandTimeout = 600
                CmdExecInvPost.ExecuteNonQuery()

                Dim strPRreceivableM As String = String.Empty
                ' The string stays empty when a receivable master with this document number
                ' already exists in the PR database, or when that lookup fails. In that case
                ' neither the master insert nor the collected detail inserts run.
                DoAddToPRReceivableMaster(masterRecord, strPRreceivableM)
                If strPRreceivableM.ToString IsNot String.Empty Then
                    Dim cmdExecPRReceivableM As New SqlCommand(strPRreceivableM, myConnection, myTransaction)
                    cmdExecPRReceivableM.CommandType = CommandType.Text
                    cmdExecPRReceivableM.CommandTimeout = 600
                    cmdExecPRReceivableM.ExecuteNonQuery()

                    ' sbPRReceivableD holds inserts only for lines whose receivable detail did not
                    ' already exist when the file was read.
                    Dim cmdExecPRReceivableD As New SqlCommand(sbPRReceivableD.ToString, myConnection, myTransaction)
                    cmdExecPRReceivableD.CommandType = CommandType.Text
                    cmdExecPRReceivableD.CommandTimeout = 600
                    cmdExecPRReceivableD.ExecuteNonQuery()
                End If

                ' The match row is added last, then the transaction commits. If the match step
                ' throws, Commit is skipped and the rethrown exception ends the run.
                DoAddToDocumentMatchD(masterRecord)
                myTransaction.Commit()

                ' A successful file is logged with zero errors and its full text, then moved to
                ' the processed location.
                AddToTaskLog(strFile, totalRows, ctrRowIndex, 0, String.Empty, File.ReadAllText(strFile))
                streamFile.Dispose()
                MoveFile(strFile, TaskStatus.Processed)
            End If
        Next
        Finally
            myConnection.Close()
        End Try

        ' After all files, the bar is set to full even if the last file stopped early.
        pbarMaster.Position = pbarMaster.Properties.Maximum

    End Sub

    ''' <summary>
    ''' Escapes a database name for use inside square brackets by doubling each closing bracket: a]b
    ''' becomes a]]b and is written as [a]]b]. Null becomes an empty string.
    ''' </summary>
    Private Function QuoteDBName(ByVal paramDBname As String) As String
        Return If(paramDBname, String.Empty).Replace("]", "]]")
    End Function

    ''' <summary>
    ''' Returns True when the number is already used by a delivery order or an invoice; UNION merges
    ''' the two one-row results. Any exception from the query is caught and leaves the result True,
    ''' so the file is then reported as a duplicate.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String) As Boolean

        IsRecordExist = True

        Try
            Using adapter = New SqlDataAdapter("SELECT 1 AS Result FROM AcCusDeliveryOrderM WHERE AcCusDeliveryOrderMID = @DocumentNo UNION SELECT 1 AS Result FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @DocumentNo", myConnection)
                adapter.SelectCommand.CommandType = CommandType.Text

                adapter.SelectCommand.Parameters.AddWithValue("@DocumentNo", paramDocNum)

                Dim dt As New DataTable
                adapter.Fill(dt)

                If dt.Rows.Count = 0 Then
                    IsRecordExist = False
                End If
            End Using
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' True when the goods issue mapping has a header for this source database name. Any exception
    ''' leaves the result True.
    ''' </summary>
    Private Function IsDatabaseExist(ByVal paramDBname As String) As Boolean
        IsDatabaseExist = True

        Try
            Using daInfo = New SqlDataAdapter("SELECT 1 AS Result FROM AcWMSBCSGoodsIssueMappingM WHERE SourceDatabaseName = @SourceDatabaseName", myConnection)
                daInfo.SelectCommand.CommandType = CommandType.Text

                daInfo.SelectCommand.Parameters.AddWithValue("@SourceDatabaseName", paramDBname)

                Dim dt As New DataTable
                daInfo.Fill(dt)

                If dt.Rows.Count = 0 Then
                    IsDatabaseExist = False
                End If
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Looks up the PR header in the named database using the [db]..table form, which resolves to
    ''' the default schema. The number is passed as a parameter, but the database name can only go
    ''' into the text, hence QuoteDBName. Any exception leaves the result True.
    ''' </summary>
    Private Function IsPRExist(ByVal paramDBname As String, ByVal paramDocNum As String) As Boolean

        IsPRExist = True

        Try
            Using adapter = New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupPurchaseOrderReqM x WHERE x.AcSupPurchaseOrderReqMID = @AcSupPurchaseOrderReqMID", QuoteDBName(paramDBname)), myConnection)
                adapter.SelectCommand.CommandType = CommandType.Text

                adapter.SelectCommand.Parameters.AddWithValue("@AcSupPurchaseOrderReqMID", paramDocNum)

                Dim dt As New DataTable
                adapter.Fill(dt)

                If dt.Rows.Count = 0 Then
                    IsPRExist = False
                End If
            End Using
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' True only when the PR line with this item number has the same stock ID and UOM. The query
    ''' text comes from GenerateScript, and unlike the lookups above, an exception here is not
    ''' caught and ends the run.
    ''' </summary>
    Private Function CheckSameStock(ByVal paramDBname As String, ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Boolean

        CheckSameStock = True
        Dim cmdInfo As New SymeTra(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupPurchaseOrderReqD WHERE AcSupPurchaseOrderReqMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s", QuoteDBName(paramDBname)))
        With cmdInfo
            .SetParameter("DocumentNo", paramDocNum, True)
            .SetParameter("ItemNo", paramLineNum)
            .SetParameter("AcStockID", paramStockID, True)
            .SetParameter("AcStockUOMID", paramUOMID, True)
        End With

        Using Adapter As New SqlDataAdapter(cmdInfo.GenerateScript(False), myConnection)
            Adapter.SelectCommand.CommandType = CommandType.Text

            Dim dt As New DataTable
            Adapter.Fill(dt)
            If dt.Rows.Count = 0 Then
                CheckSameStock = False
            End If
        End Using

    End Function

    ''' <summary>
    ''' Looks in the PR match table for the given line with a BalanceQuantity of at least the
    ''' requested quantity; if no such row exists, it returns False. Exceptions are not caught.
    ''' </summary>
    Private Function CheckSubsidiaryBalanceQuantity(ByVal paramDBname As String, ByVal paramDocType As String, ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramQuantity As Decimal) As Boolean
        CheckSubsidiaryBalanceQuantity = True

        Dim cmdInfo As New SymeTra(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupPurchaseOrderReqMatchH WHERE DocumentNo = @DocumentNo#s AND DocumentItemNo = @DocumentItemNo#n AND BalanceQuantity >= @BalanceQuantity#n", QuoteDBName(paramDBname)))
        With cmdInfo
            .SetParameter("DocumentNo", paramDocNum, True)
            .SetParameter("DocumentItemNo", paramLineNum)
            .SetParameter("BalanceQuantity", paramQuantity)
        End With

        Using Adapter As New SqlDataAdapter(cmdInfo.GenerateScript(False), myConnection)
            Adapter.SelectCommand.CommandType = CommandType.Text

            Dim dt As New DataTable
            Adapter.Fill(dt)
            If dt.Rows.Count = 0 Then
                CheckSubsidiaryBalanceQuantity = False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Runs inside the save transaction, so its lookup carries myTransaction. It builds an insert
    ''' for the receivable master, keyed by the document number, without running it, and stores it
    ''' in paramMasterSQL for DoSyncData to run. The string is left untouched when a row already
    ''' exists or the query fails.
    ''' </summary>
    Private Sub DoAddToPRReceivableMaster(ByVal paramDocumentM As WMS_AcCusDeliveryOrderM, ByRef paramMasterSQL As String)

        Try
            Using adapter As New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcWMSBCSPRReceivableM x WHERE x.AcWMSBCSPRReceivableMID = @AcWMSBCSPRReceivableMID", QuoteDBName(paramDocumentM.UserDef1)), myConnection)
                adapter.SelectCommand.CommandType = CommandType.Text
                adapter.SelectCommand.Transaction = myTransaction

                adapter.SelectCommand.Parameters.AddWithValue("@AcWMSBCSPRReceivableMID", paramDocumentM.SONo)

                Dim dt As New DataTable
                adapter.Fill(dt)

                If dt.Rows.Count = 0 Then
                    Dim cmdInfo As New SymeTra(String.Format("INSERT INTO [{0}]..AcWMSBCSPRReceivableM (AcWMSBCSPRReceivableMID, DocumentType, WMS_OrderType, WMS_SONo, WMS_HostHeaderNo, WMS_WarehouseCode, WMS_CompanyCode, WMS_DocumentDate, WMS_UserDef1, WMS_UserDef2, WMS_UserDef3, WMS_UserDef4, WMS_UserDef5, CreateBy, CreateDate, EditBy, EditDate, Stamp)
                                                      SELECT @AcWMSBCSPRReceivableMID#s AS AcWMSBCSPRReceivableMID
                                                      ,@DocumentType#s AS DocumentType
                                                      ,@WMS_OrderType#s AS WMS_OrderType
                                                      ,@WMS_SONo#s AS WMS_SONo
                                                      ,@WMS_HostHeaderNo#s AS WMS_HostHeaderNo
                                                      ,@WMS_WarehouseCode#s AS WMS_WarehouseCode  
                                                      ,@WMS_CompanyCode#s AS WMS_CompanyCode
                                                      ,@WMS_DocumentDate#d AS WMS_DocumentDate
                                                      ,@WMS_UserDef1#s AS WMS_UserDef1
                                                      ,@WMS_UserDef2#s AS WMS_UserDef2
                                                      ,@WMS_UserDef3#s AS WMS_UserDef3
                                                      ,@WMS_UserDef4#s AS WMS_UserDef4
                                                      ,@WMS_UserDef5#s AS WMS_UserDef5
                                                      ,@UserID#s AS CreateBy
                                                      ,GETDATE() AS CreateDate
                                                      ,@UserID#s AS EditBy
                                                      ,GETDATE() AS EditDate
                                                      ,0 AS Stamp", QuoteDBName(paramDocumentM.UserDef1)))

                    cmdInfo.SetParameter("AcWMSBCSPRReceivableMID", paramDocumentM.SONo, True)
                    ' DocumentType is always the text Delivery Order for rows built here.
                    cmdInfo.SetParameter("DocumentType", "Delivery Order", True)
                    cmdInfo.SetParameter("WMS_OrderType", paramDocumentM.OrderType, True)
                    cmdInfo.SetParameter("WMS_SONo", paramDocumentM.SONo, True)
                    cmdInfo.SetParameter("WMS_HostHeaderNo", paramDocumentM.HostHeaderNo, True)
                    cmdInfo.SetParameter("WMS_WarehouseCode", paramDocumentM.WarehouseCode, True)
                    cmdInfo.SetParameter("WMS_CompanyCode", paramDocumentM.CompanyCode, True)
                    cmdInfo.SetParameter("WMS_DocumentDate", paramDocumentM.ShippedDt)
                    cmdInfo.SetParameter("WMS_UserDef1", paramDocumentM.UserDef1, True)
                    cmdInfo.SetParameter("WMS_UserDef2", paramDocumentM.UserDef2, True)
                    cmdInfo.SetParameter("WMS_UserDef3", paramDocumentM.UserDef3, True)
                    cmdInfo.SetParameter("WMS_UserDef4", paramDocumentM.UserDef4, True)
                    cmdInfo.SetParameter("WMS_UserDef5", paramDocumentM.UserDef5, True)
                    cmdInfo.SetParameter("UserID", paramDocumentM.UserID, True)

                    paramMasterSQL = cmdInfo.GenerateScript(False)
                End If

            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Called once per accepted line during parsing, with no transaction open. It appends an insert
    ''' to sbPRReceivableD only if no row with this document number and item number exists. Each row
    ''' gets a new GUID key and reuses ItemNo as its display sequence and match item number.
    ''' Exceptions are swallowed, so a failed lookup just drops that line's insert.
    ''' </summary>
    Private Sub DoAddToPRReceivableDetail(ByVal paramDocumentD As WMS_AcCusDeliveryOrderD, ByVal paramDBName As String)

        Try
            Using adapter As New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcWMSBCSPRReceivableD x WHERE x.AcWMSBCSPRReceivableMID = @AcWMSBCSPRReceivableMID AND x.ItemNo = @ItemNo", QuoteDBName(paramDBName)), myConnection)
                adapter.SelectCommand.CommandType = CommandType.Text

                With adapter.SelectCommand.Parameters
                    .AddWithValue("@AcWMSBCSPRReceivableMID", paramDocumentD.SONo)
                    .AddWithValue("@ItemNo", paramDocumentD.ItemNo)
                End With

                Dim dt As New DataTable
                adapter.Fill(dt)

                If dt.Rows.Count = 0 Then
                    Dim cmdInfo As New SymeTra(String.Format("INSERT INTO [{0}]..AcWMSBCSPRReceivableD (AcWMSBCSPRReceivableDID, AcWMSBCSPRReceivableMID, ItemNo, ItemDisplaySeq, MatchIsActive, MatchType, MatchDocumentNo, MatchItemNo, WMS_SKU, WMS_FullName, WMS_UOM, WMS_ShippedQty, CreateBy, CreateDate, EditBy, EditDate, Stamp, WMS_HostHeaderNo, WMS_HostDetailNo)
                                                       SELECT NEWID() AS AcWMSBCSPRReceivableDID
                                                      ,@AcWMSBCSPRReceivableMID#s AS AcWMSBCSPRReceivableMID
                                                      ,@ItemNo#n AS ItemNo
                                                      ,@ItemNo#n AS ItemDisplaySeq
                                                      ,@MatchIsActive#s AS MatchIsActive
                                                      ,@MatchType#s AS MatchType  
                                                      ,@MatchDocumentNo#s AS MatchDocumentNo
                                                      ,@ItemNo#n AS MatchItemNo
                                                      ,@WMS_SKU#s AS WMS_SKU
                                                      ,@WMS_FullName#s AS WMS_FullName
                                                      ,@WMS_UOM#s AS WMS_UOM
                                                      ,@WMS_ShippedQty#n AS WMS_ShippedQty
                                                      ,@UserID#s AS CreateBy
                                                      ,GETDATE() AS CreateDate
                                                      ,@UserID#s AS EditBy
                                                      ,GETDATE() AS EditDate
                                                      ,0 AS Stamp
                                                      ,@HostHeaderNo#s AS WMS_HostHeaderNo
                                                      ,@HostDetailNo#n AS WMS_HostDetailNo", QuoteDBName(paramDBName)))

                    cmdInfo.SetParameter("AcWMSBCSPRReceivableMID", paramDocumentD.SONo, True)
                    cmdInfo.SetParameter("ItemNo", paramDocumentD.ItemNo)
                    cmdInfo.SetParameter("HostHeaderNo", paramDocumentD.HostHeaderNo, True)
                    cmdInfo.SetParameter("HostDetailNo", paramDocumentD.HostDetailNo)
                    ' The row is marked as an active match against the delivery order that has the
                    ' same document number.
                    cmdInfo.SetParameter("MatchIsActive", "Y", True)
                    cmdInfo.SetParameter("MatchType", "Delivery Order", True)
                    cmdInfo.SetParameter("MatchDocumentNo", paramDocumentD.SONo, True)
                    cmdInfo.SetParameter("WMS_SKU", paramDocumentD.SKU, True)
                    cmdInfo.SetParameter("WMS_FullName", paramDocumentD.Fullname, True)
                    cmdInfo.SetParameter("WMS_UOM", paramDocumentD.UOM, True)
                    cmdInfo.SetParameter("WMS_ShippedQty", paramDocumentD.ShippedQty)
                    cmdInfo.SetParameter("UserID", paramDocumentD.UserID, True)

                    sbPRReceivableD.AppendLine(cmdInfo.GenerateScript(False))

                End If

            End Using
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Calls the match procedure with the document number, PR number and database name, but only
    ''' when the PR database has no match row for this document number. Unlike the other helpers it
    ''' rethrows, so a failure here prevents Commit in DoSyncData.
    ''' </summary>
    Private Sub DoAddToDocumentMatchD(ByVal paramDocumentM As WMS_AcCusDeliveryOrderM)

        Try
            Using adapter As New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupPurchaseOrderReqMatchD x WHERE x.MatchDocumentNo = @MatchDocumentNo", QuoteDBName(paramDocumentM.UserDef1)), myConnection)
                adapter.SelectCommand.CommandType = CommandType.Text
                adapter.SelectCommand.Transaction = myTransaction

                adapter.SelectCommand.Parameters.AddWithValue("@MatchDocumentNo", paramDocumentM.SONo)

                Dim dt As New DataTable
                adapter.Fill(dt)

                If dt.Rows.Count = 0 Then
                    Dim cmdExec As New SqlCommand("pfWMSBCSDocumentMatchDAddNewUpdateExists", myConnection, myTransaction)
                    cmdExec.CommandType = CommandType.StoredProcedure
                    cmdExec.CommandTimeout = 600
                    With paramDocumentM
                        cmdExec.Parameters.AddWithValue("SONo", .SONo)
                        cmdExec.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
                        cmdExec.Parameters.AddWithValue("DatabaseName", .UserDef1)
                    End With
                    cmdExec.ExecuteNonQuery()
                End If

            End Using
        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Reads StockPrice5 for the stock and UOM in this company, and ISNULL turns a null price into
    ''' 0. With no row the function returns the Decimal default of 0; with several rows, the last
    ''' row read wins.
    ''' </summary>
    Private Function GetMatchingItemPrice(ByVal paramStockID As String, ByVal paramUOMID As String) As Decimal

        Dim cmdInfo As New SymeTra("SELECT ISNULL(StockPrice5,0) AS StockPrice5 FROM AcStockCompany WHERE AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        With cmdInfo
            .SetParameter("AcStockID", paramStockID, True)
            .SetParameter("AcStockUOMID", paramUOMID, True)
            .SetParameter("AcCompanyID", AcCompanyID, True)
        End With

        Using Adapter As New SqlDataAdapter(cmdInfo.GenerateScript(False), myConnection)
            Adapter.SelectCommand.CommandType = CommandType.Text

            Dim dt As New DataTable
            Adapter.Fill(dt)
            For Each dr As DataRow In dt.Rows

                GetMatchingItemPrice = CDec(dr("StockPrice5"))

            Next
        End Using
    End Function

    ''' <summary>
    ''' True when the mapping for this source database lists the location as a detail row. Any
    ''' exception leaves the result True.
    ''' </summary>
    Private Function IsWMSMappingLocationExist(ByVal paramLocationID As String, ByVal paramDBname As String) As Boolean
        IsWMSMappingLocationExist = True

        Try
            Using daInfo = New SqlDataAdapter("SELECT 1 AS Result FROM AcWMSBCSGoodsIssueMappingM m JOIN AcWMSBCSGoodsIssueMappingD d ON m.AcWMSBCSGoodsIssueMappingMID = d.AcWMSBCSGoodsIssueMappingMID WHERE m.SourceDatabaseName = @SourceDatabaseName AND d.AcLocationID = @AcLocationID", myConnection)
                daInfo.SelectCommand.CommandType = CommandType.Text

                With daInfo.SelectCommand.Parameters
                    .AddWithValue("@SourceDatabaseName", paramDBname)
                    .AddWithValue("@AcLocationID", paramLocationID)
                End With

                Dim dt As New DataTable
                daInfo.Fill(dt)

                If dt.Rows.Count = 0 Then
                    IsWMSMappingLocationExist = False
                End If
            End Using
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Writes the DO master through the configured procedure, with parameters matched by name. The
    ''' command is enlisted in myTransaction, so this must run after BeginTransaction.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramCusDOInv As WMS_AcCusDeliveryOrderM)
        Dim cmdExec As New SqlCommand(strStoreProcName_MasterData_DO, myConnection)
        cmdExec.CommandType = CommandType.StoredProcedure
        cmdExec.CommandTimeout = 600
        cmdExec.Transaction = myTransaction
        With paramCusDOInv

            cmdExec.Parameters.AddWithValue("SONo", .SONo)
            cmdExec.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
            cmdExec.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            cmdExec.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            cmdExec.Parameters.AddWithValue("ShippedDt", .ShippedDt)
            cmdExec.Parameters.AddWithValue("UserDef1", .UserDef1)
            cmdExec.Parameters.AddWithValue("UserDef2", .UserDef2)
            cmdExec.Parameters.AddWithValue("UserDef3", .UserDef3)
            cmdExec.Parameters.AddWithValue("UserDef4", .UserDef4)
            cmdExec.Parameters.AddWithValue("UserDef5", .UserDef5)
            cmdExec.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            cmdExec.Parameters.AddWithValue("FileName", .FileName)
            cmdExec.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
            cmdExec.Parameters.AddWithValue("AcUserID", .UserID)

        End With
        cmdExec.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Writes the invoice master from the same record, adding an empty Remark and a TotalDiscount
    ''' of 0. Like the DO master, it must run inside the open transaction.
    ''' </summary>
    Private Sub AddToDocumentMaster_Invoice(ByVal paramCusDOInv As WMS_AcCusDeliveryOrderM)
        Dim cmdExec As New SqlCommand(strStoreProcName_MasterData_INV, myConnection)
        cmdExec.CommandType = CommandType.StoredProcedure
        cmdExec.CommandTimeout = 600
        cmdExec.Transaction = myTransaction
        With paramCusDOInv

            cmdExec.Parameters.AddWithValue("SONo", .SONo)
            cmdExec.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
            cmdExec.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            cmdExec.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            cmdExec.Parameters.AddWithValue("ShippedDt", .ShippedDt)
            cmdExec.Parameters.AddWithValue("UserDef1", .UserDef1)
            cmdExec.Parameters.AddWithValue("UserDef2", .UserDef2)
            cmdExec.Parameters.AddWithValue("UserDef3", .UserDef3)
            cmdExec.Parameters.AddWithValue("UserDef4", .UserDef4)
            cmdExec.Parameters.AddWithValue("UserDef5", .UserDef5)
            cmdExec.Parameters.AddWithValue("Remark", String.Empty)
            cmdExec.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            cmdExec.Parameters.AddWithValue("TotalDiscount", 0)
            cmdExec.Parameters.AddWithValue("FileName", .FileName)
            cmdExec.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
            cmdExec.Parameters.AddWithValue("AcUserID", .UserID)

        End With
        cmdExec.ExecuteNonQuery()
    End Sub

End Class

' Imports semicolon-separated *.gi files and saves each fully valid file as a customer delivery
' order and a customer invoice under one document number. DoSyncData reads each file line by line.
' The first non-empty line fills the master and also becomes item 1. Every line is checked against
' local tables and against the source database named in the header. Accepted lines are only
' collected as script text, and receivable detail inserts gather in the shared sbPRReceivableD
' field. A clean file is saved in one transaction on the shared connection and moved with a
' processed status; a bad one is logged and moved with an error status.
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports FlexCel.Core
Imports System.Text
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Atp.FileSystem
Imports Atp.Ftp
Imports System.Globalization
Imports System.Data.SqlClient

''' <summary>
''' Keeps one connection and one transaction as fields so the lookup helpers, the save steps and the
''' receivable helpers all share them within a run.
''' </summary>
Public Class WMSBCSTaskRun_Import_Customer_DO_Interco
    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Holds receivable detail insert scripts for the current file only. It is cleared at the start
    ''' of each file and appended by DoAddToPRReceivableDetail for each accepted line. It runs in
    ''' the save transaction only when a new receivable master is inserted.
    ''' </summary>
    Private sbPRReceivableD As New StringBuilder
    ''' <summary>
    ''' Replaced by a freshly opened connection in DoSyncData. Every helper query runs on it, so the
    ''' helpers can only be called while it is open.
    ''' </summary>
    Private myConnection As New System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' Set when a file is saved. A command on a connection with a pending transaction must be given
    ''' that transaction, which is why the save-time helpers assign it to their commands.
    ''' </summary>
    Private myTransaction As SqlTransaction

    ''' <summary>
    ''' These are the starting procedure names. Each run replaces all four with what
    ''' GetWMSTaskStoredProcName returns for this task and a fixed code, with the current name
    ''' passed in as well.
    ''' </summary>
    Private strStoreProcName_MasterData_DO As String = "pfWMSBCSImportCusDeliveryOrderIntercoM"
    Private strStoreProcName_DetailData_DO As String = "pfWMSBCSImportCusDeliveryOrderIntercoD"
    Private strStoreProcName_MasterData_INV As String = "pfWMSBCSImportCusInvoiceM"
    Private strStoreProcName_DetailData_INV As String = "pfWMSBCSImportCusInvoiceIntercoD"
    ''' <summary>
    ''' Delegates to the base class; the import work itself is in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    ''' <summary>
    ''' The task id set here is turned into text later and used as the key for the stored procedure
    ''' name lookups.
    ''' </summary>
    Public Sub New()
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_DO_INTERCO

    End Sub
    ''' <summary>
    ''' Runs over every file in one pass. A validation failure is logged for its file and moves that
    ''' file aside, and later files are still processed. An exception from a save step or from a
    ''' lookup without its own Try leaves the loop, closes the connection and ends the run.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' One connection serves every check, script and posting step for all files in this run. It
        ' is closed after the last file, or when an error ends the run.
        myConnection = New System.Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try
        'CHECK IF DIFFERENT STORED PROC IS SET
        Dim strMasterCode_DO As String = "MasterData_DO"
        Dim strDetailCode_DO As String = "DetailData_DO"

        ' Each lookup receives the task id, a fixed code and the current name, and its result
        ' replaces the field for the rest of the run.
        strStoreProcName_MasterData_DO = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strMasterCode_DO, strStoreProcName_MasterData_DO)
        strStoreProcName_DetailData_DO = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strDetailCode_DO, strStoreProcName_DetailData_DO)

        Dim strMasterCode_INV As String = "MasterData_Invoice"
        Dim strDetailCode_INV As String = "DetailData_Invoice"

        strStoreProcName_MasterData_INV = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strMasterCode_INV, strStoreProcName_MasterData_INV)
        strStoreProcName_DetailData_INV = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strDetailCode_INV, strStoreProcName_DetailData_INV)

        ' Only files with the .gi extension directly in ImportPath are taken; subfolders are not
        ' searched.
        Dim ArrFiles() As String = System.IO.Directory.GetFiles(ImportPath, "*.gi", System.IO.SearchOption.TopDirectoryOnly)

        ' An empty folder still writes one log entry, with zero counts and the import error
        ' message.
        If ArrFiles.Length = 0 Then
            AddToTaskLog(String.Empty, ArrFiles.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If

        ' Files are handled one after another. A failed file does not stop the next one, but an
        ' exception does.
        For Each chosenFile As String In ArrFiles

            ' The error flag, the two script builders and the receivable detail builder all start
            ' empty for each file, so nothing from a failed file reaches the next one.
            Dim bolHasError As Boolean = False
            ' SyncErrorLog is shared by all files. Remembering its length here lets each failure
            ' log carry only the messages added for this file. Example: 120 characters before the
            ' file and 180 after the failure give the 60 characters starting at position 120.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length

            ' These hold the delivery order and invoice detail scripts for this file. Both are
            ' cleared on failure and run only in the save step.
            Dim sbStockQuery As New Text.StringBuilder
            Dim sbStockQueryINV As New Text.StringBuilder
            sbPRReceivableD.Clear()
            SetProgressText("Import Customer Delivery Order and Invoice...")

            Dim intFile_Current As Integer = 0
            ' The line count, blank lines included, sets the progress bar range. intFile_Current
            ' also counts blank lines, so the two agree when a file is read to its end.
            Dim intFile_Total = System.IO.File.ReadAllLines(chosenFile).Length
            pbarMaster.Properties.Maximum = intFile_Total
            pbarMaster.Position = 0

            ' Read as UTF-8. The Finally below disposes the reader on every path, and the paths
            ' that move the file dispose it earlier.
            Dim filereader As New System.IO.StreamReader(chosenFile, System.Text.Encoding.UTF8)
            Try

            Dim stLine As String
            Dim intLineNo As Integer = 1
            ' Holds purchase requisition numbers already confirmed in the source database for this
            ' file, so a number repeated on later lines is queried only once. Only the keys are
            ' used.
            Dim dirHeaderNo As New Dictionary(Of String, String)

            ' The first line is read before the loop. Each path that continues reads the next line
            ' itself, and paths that stop leave with Exit While.
            stLine = filereader.ReadLine

            ' One master per file. It is filled from the first non-empty line and reused by every
            ' later line for cross-checks and totals.
            Dim id As New WMS_AcCusDeliveryOrderM

            While stLine IsNot Nothing
                intFile_Current += 1
                SetProgressText(String.Format("Import Delivery Order [{0} / {1}]...", intFile_Current.ToString, intFile_Total.ToString))
                pbarMaster.Position += 1
                ' Lets the form repaint the progress text and bar while a long file is read.
                Application.DoEvents()

                ' Blank lines before the first record leave intLineNo at 1, so the next non-empty
                ' line is still read as the header. A later blank line advances intLineNo and
                ' leaves a gap in item numbers. For example, the header is item 1 and a detail is
                ' item 2; after a blank line, the next detail becomes item 4.
                If stLine = String.Empty Then
                    'DO NOT import empty record
                    If intLineNo <> 1 Then
                        intLineNo += 1
                    End If

                    stLine = filereader.ReadLine
                    Continue While
                End If

                ' A header line must have at least 19 fields (index 18). A detail line must have
                ' at least 14 (index 13). Fewer fields fail the file and are logged.
                Dim ArrSplitLine = stLine.Split(";")

                ' The record type is matched without regard to case here but compared exactly in
                ' the Document Type check below. A first line whose first field is not "DO" stops
                ' reading with nothing accepted. A later one fails the file.
                Select Case ArrSplitLine(0).ToString.ToUpper

                    Case "DO"

                        If ArrSplitLine.Length < If(intLineNo = 1, 19, 14) Then
                            bolHasError = True
                            ' SyncStatus stays Failed for the rest of the run, because nothing in
                            ' this task sets it back.
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect number of fields: {0}", ArrSplitLine.Length))
                        ElseIf intLineNo = 1 Then
                            ' The header line fills the master here. If every check passes, it
                            ' then falls through below and also becomes item 1.
                            With id
                                .DocumentType = ArrSplitLine(0).ToString
                                .OrderType = ArrSplitLine(1).ToString
                                .SONo = ArrSplitLine(2).ToString
                                ' Column 3 is the purchase requisition number that is looked up in
                                ' the source database.
                                .HostHeaderNo = ArrSplitLine(3).ToString
                                .WarehouseCode = ArrSplitLine(4).ToString
                                ' Compared with WMSCompanyCode below and with the company code on
                                ' every later line.
                                .CompanyCode = ArrSplitLine(5).ToString

                                Dim MyCultureInfo As CultureInfo = CultureInfo.CurrentCulture
                                ' The date must be exactly 14 digits, from year down to seconds,
                                ' with no separators. Anything else sets ShippedDt to a fixed
                                ' early date, fails the file and logs the raw text.
                                If Date.TryParseExact(ArrSplitLine(6).ToString, "yyyyMMddHHmmss", MyCultureInfo, DateTimeStyles.None, .ShippedDt) = False Then
                                    .ShippedDt = New Date(1899, 1, 1)

                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("{0} : {1}", "Incorrect Date format", ArrSplitLine(6).ToString))
                                End If

                                .FromLoc = ArrSplitLine(7).ToString
                                .ShipToCode = ArrSplitLine(8).ToString
                                ' Columns 9 to 13 are read per line as item fields below. Column
                                ' 14 becomes UserDef1, which every later check and insert uses as
                                ' the name of the source database.
                                .UserDef1 = ArrSplitLine(14).ToString
                                .UserDef2 = ArrSplitLine(15).ToString
                                .UserDef3 = ArrSplitLine(16).ToString
                                .UserDef4 = ArrSplitLine(17).ToString
                                .UserDef5 = ArrSplitLine(18).ToString
                                .TotalCost = 0
                                .TotalPrice = 0
                                ' Stored without folder or extension.
                                .FileName = System.IO.Path.GetFileNameWithoutExtension(chosenFile)

                                .AcCompanyID = AcCompanyID
                                ' Recorded as the user on every master, detail and receivable row
                                ' this task writes.
                                .UserID = "PROCESS MANAGER"

                                ' With company filtering on, a header for another company ends
                                ' reading without an error. Nothing is logged or saved and the
                                ' file is not moved, so it stays in the import folder.
                                If IsImportFileByWMSCompanyCode = "Y" Then
                                    If .CompanyCode <> WMSCompanyCode Then Exit While
                                End If

                                'Check ID
                                If .SONo.Length > 20 Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                                End If

                                'Check Existing
                                If IsRecordExist(.SONo) Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Document {0} already exist", .SONo))
                                End If

                                'Check WarehouseCode
                                If IsWarehouseExist(.WarehouseCode) = False Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("WarehouseCode {0} does not exist in WMS Location", .WarehouseCode))
                                End If

                                'Check ShipTo
                                If IsWarehouseExist(.FromLoc) = False Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Ship To Location {0} does not exist in WMS Location", .FromLoc))
                                End If

                                'Check Ship From
                                If IsLocationExist(.FromLoc) = False Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Ship From Location {0} does not exist", .FromLoc))
                                End If

                                'Check Database
                                If IsDatabaseExist(.UserDef1) = False Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Database {0} does not exist in WMS Goods Issue Mapping", .UserDef1))
                                End If

                                'Check Ship To Mapping
                                If IsWMSMappingLocationExist(.ShipToCode, .UserDef1) = False Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Ship To Code {0} not found in WMS Goods Issue Mapping for database {1}", .ShipToCode, .UserDef1))
                                End If

                                'Check PR Exist
                                If IsPRExist(.UserDef1, .HostHeaderNo) = False Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Purchase Requisition {0} does not exist in Database {1}", .HostHeaderNo, .UserDef1))
                                Else
                                    dirHeaderNo.Add(.HostHeaderNo, String.Empty)
                                End If
                            End With
                        End If

                        ' Reached by the header line and by every later DO line. A header or
                        ' field-count failure goes to the Else below instead.
                        If bolHasError = False Then
                            Dim iv As New WMS_AcCusDeliveryOrderD
                            With iv
                                ' Each line takes its own requisition number from column 3, which
                                ' may differ from the header's. A new number is checked below
                                ' against the header's source database.
                                .HostHeaderNo = ArrSplitLine(3).ToString
                                .ShippedDt = id.ShippedDt
                                ' ItemNo follows intLineNo, not the host item number. It is also
                                ' used as the receivable ItemNo and the match item number.
                                .ItemNo = intLineNo
                                ' Any exception from this assignment is logged as an incorrect
                                ' item number and fails the file, instead of ending the run.
                                Try
                                    .HostDetailNo = ArrSplitLine(9).ToString
                                Catch ex As Exception
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Incorrect Item No: {0}", ArrSplitLine(9).ToString))
                                End Try
                                .SKU = ArrSplitLine(10).ToString
                                .Fullname = ArrSplitLine(11).ToString
                                ' Converted with the current culture. Text that is not a number
                                ' fails the file.
                                If Not Decimal.TryParse(ArrSplitLine(12).ToString, .ShippedQty) Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Incorrect Quantity: {0}", ArrSplitLine(12).ToString))
                                End If
                                .UOM = ArrSplitLine(13).ToString

                                .AcCompanyID = AcCompanyID
                                .UserID = "PROCESS MANAGER"

                                'Check Document Type
                                If ArrSplitLine(0).ToString = id.DocumentType Then
                                    .DocumentType = id.DocumentType
                                Else
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", ArrSplitLine(0).ToString))
                                End If

                                'Check ID
                                If ArrSplitLine(2).ToString = id.SONo Then
                                    .SONo = id.SONo
                                Else
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Incorrect Document No: {0}", ArrSplitLine(2).ToString))
                                End If

                                ' A requisition number first met on an item line is checked in the
                                ' header's source database and cached on success.
                                If dirHeaderNo.ContainsKey(.HostHeaderNo) = False Then
                                    'Check PR Exist
                                    If IsPRExist(id.UserDef1, .HostHeaderNo) Then
                                        dirHeaderNo.Add(.HostHeaderNo, String.Empty)
                                    Else
                                        bolHasError = True
                                        SyncStatus = SyncStatusEnum.Failed
                                        SyncErrorLog.AppendLine(String.Format("Purchase Requisition {0} does not exist in Database {1}", .HostHeaderNo, id.UserDef1))
                                    End If
                                End If

                                'Check Company
                                If ArrSplitLine(5).ToString = id.CompanyCode Then
                                    .CompanyCode = id.CompanyCode
                                Else
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Incorrect Company Code: {0}", ArrSplitLine(5).ToString))
                                End If

                                'Check StockCode
                                If IsStockExist(.SKU, .UOM) = False Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Stock ID {0} not found", .SKU))
                                End If

                                'Check Same Stock
                                If CheckSameStock(id.UserDef1, .HostHeaderNo, .HostDetailNo, .SKU, .UOM) = False Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Stock ID {0} and UOM {1} does not match in PR Document {2} in Item No {3}", .SKU, .UOM, .HostHeaderNo, .HostDetailNo))
                                End If

                                'Check Balance Quantity
                                If CheckSubsidiaryBalanceQuantity(id.UserDef1, "Purchase Requisition", .HostHeaderNo, .HostDetailNo, .ShippedQty) = False Then
                                    bolHasError = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine(String.Format("Item Quantity exceeded Balance Quantity in PR Document {0}, Item No {1}", .HostHeaderNo, .HostDetailNo))
                                End If

                                id.TotalCost += DoRoundOffPrice(GetStockCost(.SKU, .UOM) * .ShippedQty)

                                ' The price is rounded per line before it is added. Example: price
                                ' 12.5 times quantity 4 gives 50 for this line, which goes into
                                ' the running total that both master procedures receive.
                                id.TotalPrice += DoRoundOffPrice(GetMatchingItemPrice(.SKU, .UOM) * .ShippedQty)

                                If bolHasError = False Then
                                    ' The detail command is only collected as script text here.
                                    ' Nothing reaches the database until the save, so a bad later
                                    ' line discards every script for the file.
                                    Dim ssql As New SymeTra(String.Format("EXEC [{0}] @SONo#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, @SKU#s, @Fullname#s, @ShippedQty#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData_DO))
                                    With iv
                                        ' Every #s marker gets its value set with True and every
                                        ' #n marker without it.
                                        ssql.SetParameter("SONo", .SONo, True)
                                        ssql.SetParameter("CompanyCode", .CompanyCode, True)
                                        ssql.SetParameter("ItemNo", .ItemNo)
                                        ssql.SetParameter("HostDetailNo", .HostDetailNo)
                                        ssql.SetParameter("SKU", .SKU, True)
                                        ssql.SetParameter("Fullname", .Fullname, True)
                                        ssql.SetParameter("ShippedQty", .ShippedQty)
                                        ssql.SetParameter("UOM", .UOM, True)
                                        ssql.SetParameter("AcCompanyID", .AcCompanyID, True)
                                        ssql.SetParameter("AcUserID", .UserID, True)
                                    End With
                                    sbStockQuery.AppendLine(ssql.GenerateScript(False))

                                    ' The invoice detail script takes the same values as the
                                    ' delivery order detail. Each delivery order line therefore
                                    ' gets an invoice line with the same document and item number.
                                    Dim ssqlINV As New SymeTra(String.Format("EXEC [{0}] @SONo#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, @SKU#s, @Fullname#s, @ShippedQty#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData_INV))
                                    With iv
                                        ssqlINV.SetParameter("SONo", .SONo, True)
                                        ssqlINV.SetParameter("CompanyCode", .CompanyCode, True)
                                        ssqlINV.SetParameter("ItemNo", .ItemNo)
                                        ssqlINV.SetParameter("HostDetailNo", .HostDetailNo)
                                        ssqlINV.SetParameter("SKU", .SKU, True)
                                        ssqlINV.SetParameter("Fullname", .Fullname, True)
                                        ssqlINV.SetParameter("ShippedQty", .ShippedQty)
                                        ssqlINV.SetParameter("UOM", .UOM, True)
                                        ssqlINV.SetParameter("AcCompanyID", .AcCompanyID, True)
                                        ssqlINV.SetParameter("AcUserID", .UserID, True)
                                    End With
                                    sbStockQueryINV.AppendLine(ssqlINV.GenerateScript(False))

                                    'Add to PR Match Receivable 
                                    DoAddToPRReceivableDetail(iv, id.UserDef1)

                                    ' DoAddToPRReceivableDetail has just queried the source
                                    ' database outside any transaction. intLineNo advances only
                                    ' after an accepted line, so a clean file numbers its items 1,
                                    ' 2, 3 unless blank lines come between.
                                    intLineNo += 1
                                    stLine = filereader.ReadLine
                                    Continue While
                                Else
                                    'Clear stringbuilder
                                    sbStockQuery.Clear()
                                    sbStockQueryINV.Clear()

                                    'FOR ERROR LOG
                                    AddToTaskLog(chosenFile, intFile_Total, intFile_Current, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), stLine), System.IO.File.ReadAllText(chosenFile))
                                    ' The reader is closed before the move so the file is not held
                                    ' open. The Dispose in Finally then has no further effect.
                                    filereader.Dispose()
                                    MoveFile(chosenFile, TaskStatus.Err)
                                    ' Leaving the loop with bolHasError set skips the save step.
                                    Exit While
                                End If
                            End With
                        Else

                            'FOR ERROR LOG
                            AddToTaskLog(chosenFile, intFile_Total, intFile_Current, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), stLine), System.IO.File.ReadAllText(chosenFile))
                            filereader.Dispose()
                            MoveFile(chosenFile, TaskStatus.Err)
                            Exit While
                        End If

                    Case Else
                        ' A first line that is not DO leaves the file unlogged and unmoved, so it
                        ' is read again on the next run.
                        If intLineNo = 1 Then Exit While
                        bolHasError = True
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", ArrSplitLine(0).ToString))
                        sbStockQuery.Clear()
                        sbStockQueryINV.Clear()
                        AddToTaskLog(chosenFile, intFile_Total, intFile_Current, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), stLine), System.IO.File.ReadAllText(chosenFile))
                        filereader.Dispose()
                        MoveFile(chosenFile, TaskStatus.Err)
                        Exit While
                End Select

            End While

            'Add to database
            If bolHasError = False AndAlso sbStockQuery.Length > 0 Then
                SetProgressText(String.Format("Saving Document {0} ...", id.SONo))
                Application.DoEvents()
                ' The delivery order master goes in before its detail script, and posting runs
                ' only after the details. Everything below runs in one transaction, which closing
                ' the connection rolls back if a step throws.
                myTransaction = myConnection.BeginTransaction()
                ' AddToDocumentMaster reads myTransaction, so it must be called after
                ' BeginTransaction.
                AddToDocumentMaster(id)

                Dim mycmd2 As New SqlCommand(sbStockQuery.ToString, myConnection, myTransaction)
                mycmd2.CommandType = System.Data.CommandType.Text
                ' 600 seconds, the same timeout as every other save step.
                mycmd2.CommandTimeout = 10 * 60
                mycmd2.ExecuteNonQuery()

                Dim sbPostSalesQuery As New Text.StringBuilder
                ' Posting names only the document, so it must run after the master and details
                ' exist within the same transaction.
                Dim sqlPost As New SymeTra("EXEC dbo.pfPostCusDeliveryOrder @DocumentNo#s")
                sqlPost.SetParameter("DocumentNo", id.SONo, True)
                sbPostSalesQuery.AppendLine(sqlPost.GenerateScript(False))

                Dim mycmd8 As New SqlCommand(sbPostSalesQuery.ToString, myConnection, myTransaction)
                mycmd8.CommandType = System.Data.CommandType.Text
                mycmd8.CommandTimeout = 10 * 60
                mycmd8.ExecuteNonQuery()

                ' The invoice master is written under the same number and with the same total
                ' price as the delivery order. Its details and posting then follow in the same
                ' order.
                AddToDocumentMaster_Invoice(id)

                ' The invoice details run after the invoice master, just as the delivery order
                ' details follow theirs.
                Dim mycmd4 As New SqlCommand(sbStockQueryINV.ToString, myConnection, myTransaction)
                mycmd4.CommandType = System.Data.CommandType.Text
                mycmd4.CommandTimeout = 10 * 60
                mycmd4.ExecuteNonQuery()


                Dim sbPostSalesQueryINV As New Text.StringBuilder
                Dim sqlPostINV As New SymeTra("EXEC dbo.pfPostCusInvoice @DocumentNo#s")
                sqlPostINV.SetParameter("DocumentNo", id.SONo, True)
                sbPostSalesQueryINV.AppendLine(sqlPostINV.GenerateScript(False))

                Dim mycmdINV As New SqlCommand(sbPostSalesQueryINV.ToString, myConnection, myTransaction)
                mycmdINV.CommandType = System.Data.CommandType.Text
                mycmdINV.CommandTimeout = 10 * 60
                mycmdINV.ExecuteNonQuery()


                ' DoAddToPRReceivableMaster fills this only when the source database has no
                ' receivable master for the document number. The test below compares references,
                ' so it passes only when a generated script was assigned.
                Dim sbPRMasterQuery As String = String.Empty
                DoAddToPRReceivableMaster(id, sbPRMasterQuery)
                If sbPRMasterQuery.ToString IsNot String.Empty Then
                    Dim mycmd6 As New SqlCommand(sbPRMasterQuery, myConnection, myTransaction)
                    mycmd6.CommandType = System.Data.CommandType.Text
                    mycmd6.CommandTimeout = 10 * 60
                    mycmd6.ExecuteNonQuery()

                    ' Receivable details run only together with a new receivable master. If the
                    ' master already existed, the details collected while reading are not run.
                    Dim mycmd7 As New SqlCommand(sbPRReceivableD.ToString, myConnection, myTransaction)
                    mycmd7.CommandType = System.Data.CommandType.Text
                    mycmd7.CommandTimeout = 10 * 60
                    mycmd7.ExecuteNonQuery()
                End If

                ' Runs last before commit. Its exceptions are rethrown, so a failure here leaves
                ' every step above uncommitted.
                DoAddToDocumentMatchD(id)
                myTransaction.Commit()

                ' Success is logged with zero errors after the commit, and the file then moves
                ' with the processed status. A failed save therefore leaves the file in the import
                ' folder.
                AddToTaskLog(chosenFile, intFile_Total, intFile_Current, 0, String.Empty, System.IO.File.ReadAllText(chosenFile))
                filereader.Dispose()
                ' The reader is disposed before the move for the same reason as on the error path.
                MoveFile(chosenFile, TaskStatus.Processed)
            End If
            Finally
                filereader.Dispose()
            End Try
        Next
        Finally
            ' Runs both on normal completion and when an exception leaves the loop. In the second
            ' case, the remaining files wait for the next run.
            myConnection.Close()
        End Try

        ' The bar's range is still that of the last file read, so this shows the bar full.
        pbarMaster.Position = pbarMaster.Properties.Maximum
    End Sub

    ''' <summary>
    ''' Doubles each closing bracket so a database name can sit inside [ ] in the queries below.
    ''' Example: a]b becomes a]]b and is written [a]]b]. Nothing comes back as Nothing.
    ''' </summary>
    Private Function GetQuotedDBName(ByVal paramDBname As String) As String
        If paramDBname Is Nothing Then Return paramDBname
        Return paramDBname.Replace("]", "]]")
    End Function

    ''' <summary>
    ''' Queries both the delivery order and the invoice masters for the number. The result starts at
    ''' True and any exception is swallowed, so a failed query reports the document as existing and
    ''' fails the file.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String) As Boolean
        Dim bolResult As Boolean = True
        Try
            Using da As New SqlDataAdapter("SELECT 1 AS Result FROM AcCusDeliveryOrderM WHERE AcCusDeliveryOrderMID = @DocumentNo UNION SELECT 1 AS Result FROM AcCusInvoiceM WHERE AcCusInvoiceMID = @DocumentNo", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.Parameters.AddWithValue("@DocumentNo", paramDocNum)
                    Dim dt As New DataTable
                    .Fill(dt)
                    If dt.Rows.Count = 0 Then
                        bolResult = False
                    End If
                End With
            End Using
        Catch ex As Exception

        End Try
        Return bolResult
    End Function

    ''' <summary>
    ''' True when the name appears as a source database in the goods issue mapping. An exception
    ''' leaves the result True.
    ''' </summary>
    Private Function IsDatabaseExist(ByVal paramDBname As String) As Boolean
        Dim bolResult As Boolean = True
        Try
            Using da As New SqlDataAdapter("SELECT 1 AS Result FROM AcWMSBCSGoodsIssueMappingM WHERE SourceDatabaseName = @SourceDatabaseName", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.Parameters.AddWithValue("@SourceDatabaseName", paramDBname)
                    Dim dt As New DataTable
                    .Fill(dt)
                    If dt.Rows.Count = 0 Then
                        bolResult = False
                    End If
                End With
            End Using
        Catch ex As Exception

        End Try
        Return bolResult
    End Function

    ''' <summary>
    ''' Looks for the requisition in the named database under that database's default schema,
    ''' because of the two dots in the table name. Returns True if the query throws.
    ''' </summary>
    Private Function IsPRExist(ByVal paramDBname As String, ByVal paramDocNum As String) As Boolean
        Dim bolResult As Boolean = True
        Try
            Using da As New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupPurchaseOrderReqM x WHERE x.AcSupPurchaseOrderReqMID = @AcSupPurchaseOrderReqMID", GetQuotedDBName(paramDBname)), myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.Parameters.AddWithValue("@AcSupPurchaseOrderReqMID", paramDocNum)
                    Dim dt As New DataTable
                    .Fill(dt)
                    If dt.Rows.Count = 0 Then
                        bolResult = False
                    End If
                End With
            End Using
        Catch ex As Exception

        End Try
        Return bolResult
    End Function

    ''' <summary>
    ''' Unlike the checks above, this function has no Try, so a query error leaves DoSyncData and
    ''' ends the run. The values go into the script text through SetParameter and GenerateScript
    ''' instead of being sent as command parameters.
    ''' </summary>
    Private Function CheckSameStock(ByVal paramDBname As String, ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Boolean
        Dim bolResult As Boolean = True
        Dim mySQL As New SymeTra(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupPurchaseOrderReqD WHERE AcSupPurchaseOrderReqMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s", GetQuotedDBName(paramDBname)))
        mySQL.SetParameter("DocumentNo", paramDocNum, True)
        mySQL.SetParameter("ItemNo", paramLineNum)
        mySQL.SetParameter("AcStockID", paramStockID, True)
        mySQL.SetParameter("AcStockUOMID", paramUOMID, True)
        Dim sqlstr As String = mySQL.GenerateScript(False)

        Using da As New SqlDataAdapter(sqlstr, myConnection)
            With da
                .SelectCommand.CommandType = CommandType.Text
                Dim dt As New DataTable
                .Fill(dt)
                If dt.Rows.Count = 0 Then
                    bolResult = False
                End If
            End With
        End Using
        Return bolResult
    End Function

    ''' <summary>
    ''' Follows the same pattern as CheckSameStock: a missing row gives False, and a query error
    ''' ends the run.
    ''' </summary>
    Private Function CheckSubsidiaryBalanceQuantity(ByVal paramDBname As String, ByVal paramDocType As String, ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramQuantity As Decimal) As Boolean
        Dim bolResult As Boolean = True
        Dim mySQL As New SymeTra(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupPurchaseOrderReqMatchH WHERE DocumentNo = @DocumentNo#s AND DocumentItemNo = @DocumentItemNo#n AND BalanceQuantity >= @BalanceQuantity#n", GetQuotedDBName(paramDBname)))
        mySQL.SetParameter("DocumentNo", paramDocNum, True)
        mySQL.SetParameter("DocumentItemNo", paramLineNum)
        mySQL.SetParameter("BalanceQuantity", paramQuantity)
        Dim sqlstr As String = mySQL.GenerateScript(False)

        Using da As New SqlDataAdapter(sqlstr, myConnection)
            With da
                .SelectCommand.CommandType = CommandType.Text
                Dim dt As New DataTable
                .Fill(dt)
                If dt.Rows.Count = 0 Then
                    bolResult = False
                End If
            End With
        End Using
        Return bolResult
    End Function

    ''' <summary>
    ''' Called during the save. It looks in the source database for a receivable master keyed by the
    ''' document number and, if none exists, returns the insert script through paramMasterSQL. Any
    ''' exception is swallowed, which leaves the argument empty and skips both receivable inserts
    ''' while the rest still commits.
    ''' </summary>
    Private Sub DoAddToPRReceivableMaster(ByVal paramDocumentM As WMS_AcCusDeliveryOrderM, ByRef paramMasterSQL As String)
        Try
            Using da As New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcWMSBCSPRReceivableM x WHERE x.AcWMSBCSPRReceivableMID = @AcWMSBCSPRReceivableMID", GetQuotedDBName(paramDocumentM.UserDef1)), myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    ' A command on a connection with a pending transaction must be given that
                    ' transaction, or SqlClient refuses to run it.
                    .SelectCommand.Transaction = myTransaction
                    .SelectCommand.Parameters.AddWithValue("@AcWMSBCSPRReceivableMID", paramDocumentM.SONo)
                    Dim dt As New DataTable
                    .Fill(dt)
                    If dt.Rows.Count = 0 Then
                        ' The receivable master reuses the document number as its key and as
                        ' WMS_SONo, and is typed as a delivery order. Create and edit times come
                        ' from the server clock.
                        Dim sCmd As New SymeTra(String.Format("INSERT INTO [{0}]..AcWMSBCSPRReceivableM (AcWMSBCSPRReceivableMID, DocumentType, WMS_OrderType, WMS_SONo, WMS_HostHeaderNo, WMS_WarehouseCode, WMS_CompanyCode, WMS_DocumentDate, WMS_UserDef1, WMS_UserDef2, WMS_UserDef3, WMS_UserDef4, WMS_UserDef5, CreateBy, CreateDate, EditBy, EditDate, Stamp)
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
                                                      ,0 AS Stamp", GetQuotedDBName(paramDocumentM.UserDef1)))
                        sCmd.SetParameter("AcWMSBCSPRReceivableMID", paramDocumentM.SONo, True)
                        sCmd.SetParameter("DocumentType", "Delivery Order", True)
                        sCmd.SetParameter("WMS_OrderType", paramDocumentM.OrderType, True)
                        sCmd.SetParameter("WMS_SONo", paramDocumentM.SONo, True)
                        sCmd.SetParameter("WMS_HostHeaderNo", paramDocumentM.HostHeaderNo, True)
                        sCmd.SetParameter("WMS_WarehouseCode", paramDocumentM.WarehouseCode, True)
                        sCmd.SetParameter("WMS_CompanyCode", paramDocumentM.CompanyCode, True)
                        sCmd.SetParameter("WMS_DocumentDate", paramDocumentM.ShippedDt)
                        sCmd.SetParameter("WMS_UserDef1", paramDocumentM.UserDef1, True)
                        sCmd.SetParameter("WMS_UserDef2", paramDocumentM.UserDef2, True)
                        sCmd.SetParameter("WMS_UserDef3", paramDocumentM.UserDef3, True)
                        sCmd.SetParameter("WMS_UserDef4", paramDocumentM.UserDef4, True)
                        sCmd.SetParameter("WMS_UserDef5", paramDocumentM.UserDef5, True)
                        sCmd.SetParameter("UserID", paramDocumentM.UserID, True)

                        paramMasterSQL = sCmd.GenerateScript(False)
                    End If
                End With
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Called while the file is being read, before any transaction. If the source database has no
    ''' receivable detail for this document and item number, it appends an insert script to
    ''' sbPRReceivableD. An existing row or an exception adds nothing, so that line gets no new
    ''' receivable detail.
    ''' </summary>
    Private Sub DoAddToPRReceivableDetail(ByVal paramDocumentD As WMS_AcCusDeliveryOrderD, ByVal paramDBName As String)
        Try
            Using da As New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcWMSBCSPRReceivableD x WHERE x.AcWMSBCSPRReceivableMID = @AcWMSBCSPRReceivableMID AND x.ItemNo = @ItemNo", GetQuotedDBName(paramDBName)), myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    With .SelectCommand.Parameters
                        .AddWithValue("@AcWMSBCSPRReceivableMID", paramDocumentD.SONo)
                        .AddWithValue("@ItemNo", paramDocumentD.ItemNo)
                    End With
                    Dim dt As New DataTable
                    .Fill(dt)
                    If dt.Rows.Count = 0 Then
                        ' The key is a new GUID from the server. ItemNo also fills the display
                        ' sequence and the match item number, and the match points back to this
                        ' delivery order.
                        Dim sCmd As New SymeTra(String.Format("INSERT INTO [{0}]..AcWMSBCSPRReceivableD (AcWMSBCSPRReceivableDID, AcWMSBCSPRReceivableMID, ItemNo, ItemDisplaySeq, MatchIsActive, MatchType, MatchDocumentNo, MatchItemNo, WMS_SKU, WMS_FullName, WMS_UOM, WMS_ShippedQty, CreateBy, CreateDate, EditBy, EditDate, Stamp, WMS_HostHeaderNo, WMS_HostDetailNo)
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
                                                      ,@HostDetailNo#n AS WMS_HostDetailNo", GetQuotedDBName(paramDBName)))
                        With paramDocumentD
                            sCmd.SetParameter("AcWMSBCSPRReceivableMID", .SONo, True)
                            sCmd.SetParameter("ItemNo", .ItemNo)
                            sCmd.SetParameter("HostHeaderNo", .HostHeaderNo, True)
                            sCmd.SetParameter("HostDetailNo", .HostDetailNo)
                            sCmd.SetParameter("MatchIsActive", "Y", True)
                            sCmd.SetParameter("MatchType", "Delivery Order", True)
                            sCmd.SetParameter("MatchDocumentNo", .SONo, True)
                            sCmd.SetParameter("WMS_SKU", .SKU, True)
                            sCmd.SetParameter("WMS_FullName", .Fullname, True)
                            sCmd.SetParameter("WMS_UOM", .UOM, True)
                            sCmd.SetParameter("WMS_ShippedQty", .ShippedQty)
                            sCmd.SetParameter("UserID", .UserID, True)
                        End With
                        sbPRReceivableD.AppendLine(sCmd.GenerateScript(False))
                    End If
                End With
            End Using
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Skipped when any match row already refers to this delivery order number. Errors are
    ''' rethrown, so the save's transaction is not committed and the file stays to be run again.
    ''' </summary>
    Private Sub DoAddToDocumentMatchD(ByVal paramDocumentM As WMS_AcCusDeliveryOrderM)
        Try
            Using da As New SqlDataAdapter(String.Format("SELECT 1 AS Result FROM [{0}]..AcSupPurchaseOrderReqMatchD x WHERE x.MatchDocumentNo = @MatchDocumentNo", GetQuotedDBName(paramDocumentM.UserDef1)), myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    ' Given the save transaction for the same reason as in
                    ' DoAddToPRReceivableMaster.
                    .SelectCommand.Transaction = myTransaction
                    .SelectCommand.Parameters.AddWithValue("@MatchDocumentNo", paramDocumentM.SONo)
                    Dim dt As New DataTable
                    .Fill(dt)
                    If dt.Rows.Count = 0 Then
                        ' The procedure receives the document number, its requisition number and
                        ' the source database name, and runs inside the save transaction.
                        Dim cmdD As New SqlCommand("pfWMSBCSDocumentMatchDAddNewUpdateExists", myConnection, myTransaction)
                        cmdD.CommandType = CommandType.StoredProcedure
                        cmdD.CommandTimeout = 10 * 60

                        With paramDocumentM
                            cmdD.Parameters.AddWithValue("SONo", .SONo)
                            cmdD.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
                            cmdD.Parameters.AddWithValue("DatabaseName", .UserDef1)
                        End With

                        cmdD.ExecuteNonQuery()
                    End If
                End With
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Reads StockPrice5 for this company, stock and unit. No row gives 0, a null price gives 0,
    ''' and with several rows the last one read wins.
    ''' </summary>
    Private Function GetMatchingItemPrice(ByVal paramStockID As String, ByVal paramUOMID As String) As Decimal
        Dim decResult As Decimal = 0

        Dim mySQL As New SymeTra("SELECT ISNULL(StockPrice5,0) AS StockPrice5 FROM AcStockCompany WHERE AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        mySQL.SetParameter("AcStockID", paramStockID, True)
        mySQL.SetParameter("AcStockUOMID", paramUOMID, True)
        mySQL.SetParameter("AcCompanyID", AcCompanyID, True)
        Dim sqlstr As String = mySQL.GenerateScript(False)

        Using da As New SqlDataAdapter(sqlstr, myConnection)
            With da
                .SelectCommand.CommandType = CommandType.Text
                Dim dt As New DataTable
                .Fill(dt)

                For Each dr As DataRow In dt.Rows
                    decResult = dr("StockPrice5")
                Next

            End With
        End Using

        Return decResult
    End Function

    ''' <summary>
    ''' Joins mapping masters to their details, so a location counts only under the given source
    ''' database. An exception leaves the result True.
    ''' </summary>
    Private Function IsWMSMappingLocationExist(ByVal paramLocationID As String, ByVal paramDBname As String) As Boolean
        Dim bolResult As Boolean = True
        Try
            Using da As New SqlDataAdapter("SELECT 1 AS Result FROM AcWMSBCSGoodsIssueMappingM m JOIN AcWMSBCSGoodsIssueMappingD d ON m.AcWMSBCSGoodsIssueMappingMID = d.AcWMSBCSGoodsIssueMappingMID WHERE m.SourceDatabaseName = @SourceDatabaseName AND d.AcLocationID = @AcLocationID", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    With .SelectCommand.Parameters
                        .AddWithValue("@SourceDatabaseName", paramDBname)
                        .AddWithValue("@AcLocationID", paramLocationID)
                    End With
                    Dim dt As New DataTable
                    .Fill(dt)
                    If dt.Rows.Count = 0 Then
                        bolResult = False
                    End If
                End With
            End Using
        Catch ex As Exception

        End Try
        Return bolResult
    End Function

    ''' <summary>
    ''' Writes the delivery order master through the configured procedure inside myTransaction,
    ''' which must already be started. TotalPrice must be complete, so this runs only after every
    ''' line has been read.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramCusDOInv As WMS_AcCusDeliveryOrderM)
        Dim cmdM As New SqlCommand(strStoreProcName_MasterData_DO, myConnection)
        With paramCusDOInv
            cmdM.CommandType = CommandType.StoredProcedure
            cmdM.CommandTimeout = 10 * 60
            cmdM.Transaction = myTransaction
            cmdM.Parameters.AddWithValue("SONo", .SONo)
            cmdM.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
            cmdM.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            cmdM.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            cmdM.Parameters.AddWithValue("ShippedDt", .ShippedDt)
            cmdM.Parameters.AddWithValue("UserDef1", .UserDef1)
            cmdM.Parameters.AddWithValue("UserDef2", .UserDef2)
            cmdM.Parameters.AddWithValue("UserDef3", .UserDef3)
            cmdM.Parameters.AddWithValue("UserDef4", .UserDef4)
            cmdM.Parameters.AddWithValue("UserDef5", .UserDef5)
            cmdM.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            cmdM.Parameters.AddWithValue("FileName", .FileName)

            ' The task's company id, not the company code read from the file.
            cmdM.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
            cmdM.Parameters.AddWithValue("AcUserID", .UserID)
        End With
        cmdM.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Sends the same fields as the delivery order master, plus an empty remark and a zero total
    ''' discount, to the configured invoice master procedure in the same transaction.
    ''' </summary>
    Private Sub AddToDocumentMaster_Invoice(ByVal paramCusDOInv As WMS_AcCusDeliveryOrderM)
        Dim cmdM As New SqlCommand(strStoreProcName_MasterData_INV, myConnection)
        With paramCusDOInv
            cmdM.CommandType = CommandType.StoredProcedure
            cmdM.CommandTimeout = 10 * 60
            cmdM.Transaction = myTransaction
            cmdM.Parameters.AddWithValue("SONo", .SONo)
            cmdM.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
            cmdM.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            cmdM.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            cmdM.Parameters.AddWithValue("ShippedDt", .ShippedDt)
            cmdM.Parameters.AddWithValue("UserDef1", .UserDef1)
            cmdM.Parameters.AddWithValue("UserDef2", .UserDef2)
            cmdM.Parameters.AddWithValue("UserDef3", .UserDef3)
            cmdM.Parameters.AddWithValue("UserDef4", .UserDef4)
            cmdM.Parameters.AddWithValue("UserDef5", .UserDef5)
            cmdM.Parameters.AddWithValue("Remark", String.Empty)

            cmdM.Parameters.AddWithValue("TotalPrice", .TotalPrice)

            cmdM.Parameters.AddWithValue("TotalDiscount", 0)

            cmdM.Parameters.AddWithValue("FileName", .FileName)

            cmdM.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
            cmdM.Parameters.AddWithValue("AcUserID", .UserID)
        End With
        cmdM.ExecuteNonQuery()
    End Sub

End Class

' Imports goods received notes from *.grn text files in ImportPath, one receipt per file.
' DoSyncData reads each file line by line. The first non-blank line fills the
' WMS_AcSupGoodsReceiveNoteM header, and every line, that first one included, becomes a detail
' row. Each detail row is checked against the header and, through the private lookup functions
' that share myConnection, against purchase orders, stock and balances. Valid lines are queued as
' EXEC scripts; any error on a line rejects the whole file, which is logged and moved with
' TaskStatus.Err. A fully valid file is written in one transaction (master row, then the detail
' batch, then posting), and only then is it logged and moved with TaskStatus.Processed.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Utils
Imports SmartAccLibrary

''' <summary>
''' Header of one goods received note built from the first data row of a *.grn file. TotalDiscount
''' and TotalPrice start at zero and are summed over the lines.
''' </summary>
Public Class WMS_AcSupGoodsReceiveNoteM
    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property ReceiptNo As String
    Public Property PONo As String
    Public Property HostHeaderNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property GRNConfirmDt As Date
    Public Property TotalDiscount As Decimal
    Public Property TotalPrice As Decimal
    Public Property FileName As String
    Public Property AcCompanyID As String
    Public Property UserID As String
End Class

Public Class WMSBCSTaskRun_Import_Supplier_GRN
    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Opened at the start of DoSyncData and closed in its outer Finally; every lookup below and
    ''' every save command runs on it.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Set only while one file is being saved. AddToDocumentMaster and both save commands enlist in
    ''' it, and it is reset to Nothing after commit or rollback; the lookups run before it begins
    ''' and use no transaction.
    ''' </summary>
    Private myTransaction As SqlTransaction

    ''' <summary>
    ''' Default procedure names for the master and detail rows. DoSyncData passes each to
    ''' GetWMSTaskStoredProcName and stores what comes back, so a later run passes the name resolved
    ''' by the earlier one.
    ''' </summary>
    Dim strStoreProcName_MasterData As String = "pfWMSBCSImportSupGoodsReceiveNoteM"
    Dim strStoreProcName_DetailData As String = "pfWMSBCSImportSupGoodsReceiveNoteD"

    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub
    Public Sub New()
        ' This task ID is what DoSyncData passes to GetWMSTaskStoredProcName to pick this task's
        ' procedure names.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_GRN

    End Sub

    ''' <summary>
    ''' Processes every *.grn file in the top level of ImportPath, in the order Directory.GetFiles
    ''' returns them. Each file gets its own reader, PO cache, header and command batch, and its
    ''' errors are read from SyncErrorLog starting where the log ended when the file began.
    ''' SyncStatus is set to Failed by any rejected file and is not reset here for later files. An
    ''' exception thrown while saving ends the whole run once the connection is closed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        ' The connection is opened once for the whole run and closed in the outer Finally, even
        ' when a save throws.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        Dim strTaskParamType_MasterData As String = "MasterData"
        Dim strTaskParamType_DetailData As String = "DetailData"

        ' The task ID and a parameter type select the procedure name, and the field's current
        ' value is passed as the third argument.
        strStoreProcName_MasterData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strTaskParamType_MasterData, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strTaskParamType_DetailData, strStoreProcName_DetailData)

        Dim folderPath As String = ImportPath
        Dim fileExtension As String = "*.grn"

        Dim filesToProcess As String() = Directory.GetFiles(folderPath, fileExtension, SearchOption.TopDirectoryOnly)

        ' With no files found, a single entry with an empty file name, zero counts and
        ' Err_Msg_Import is logged.
        If filesToProcess.Length = 0 Then
            AddToTaskLog(String.Empty, filesToProcess.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If

        For Each Textfile In filesToProcess
            ' Marks where this file's messages begin in the shared SyncErrorLog, so a rejection
            ' log quotes only this file's errors.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length

            ' Becomes True at the first error in this file and is never reset for it. It decides
            ' both whether a line is queued and whether the file is saved.
            Dim config = False

            ' Collects one EXEC script per valid line; none of them runs until every line of the
            ' file has passed.
            Dim MyBulkCommandText As New StringBuilder
            SetProgressText("Import Goods Receive Note...")

            Dim nMasterCount As Integer = 0
            ' The file is read once here only to count its lines, blank ones included, for the
            ' progress bar. nMasterCount below counts the same lines, so the bar reaches its
            ' maximum only when every line has been read.
            Dim numOfLine As Integer = File.ReadAllLines(Textfile).Length
            pbarMaster.Properties.Maximum = numOfLine
            pbarMaster.Position = 0

            Dim VarObjReader As New StreamReader(Textfile, System.Text.Encoding.UTF8)
            Try

            Dim tempData As String
            Dim lineCount As Integer = 1

            ' Maps each accepted purchase order number to its supplier ID, starting with the
            ' header's HostHeaderNo. Every further PO in the file must have that same supplier.
            Dim DTPONum As New Dictionary(Of String, String)

            tempData = VarObjReader.ReadLine()

            ' Filled from the first non-blank line only, and then used as the reference that every
            ' line is compared with.
            Dim docNo As New WMS_AcSupGoodsReceiveNoteM

            While tempData IsNot Nothing

                nMasterCount = nMasterCount + 1

                SetProgressText(String.Format("Import Goods Receive Note [{0} / {1}]...", nMasterCount.ToString, numOfLine.ToString))

                pbarMaster.Position += 1
                ' Lets the form process pending messages, so the progress text and bar repaint
                ' between lines.
                Application.DoEvents()

                ' A blank line is skipped. Once the first data line is in, a blank line still
                ' advances lineCount, so ItemNo gets a gap. Example: header line, blank line, data
                ' line gives ItemNo 1, then 3. Blank lines before the first data line do not
                ' advance it.
                If tempData = String.Empty Then
                    If lineCount <> 1 Then
                        lineCount += 1
                    End If

                    tempData = VarObjReader.ReadLine()
                    Continue While
                End If

                ' Each line needs at least 16 ';'-separated fields (indexes 0 to 15); a shorter
                ' line rejects the file. Quantities and prices are parsed with the current
                ' culture, so the decimal separator must match it.
                Dim lineData() = tempData.Split(CChar(";"))

                ' A first line whose type is not POGRN stops reading: nothing is saved and the
                ' file is not moved. A later line of another type rejects the file. This test
                ' ignores case, but the detail check against the header's type below does not.
                If lineData(0).ToString().ToUpper() <> "POGRN" Then
                    If lineCount = 1 Then Exit While
                    config = True
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine($"Incorrect Document Type: {lineData(0).ToString()}")
                End If

                ' The field count is tested after the type, so a line that fails both logs two
                ' messages before the file is rejected.
                If lineData.Length < 16 Then
                    config = True
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine($"Incorrect number of fields: {lineData.Length}")
                ElseIf lineCount = 1 Then
                    With docNo
                        .DocumentType = lineData(0).ToString()
                        .OrderType = lineData(1).ToString()
                        .ReceiptNo = lineData(2).ToString()
                        .PONo = lineData(3).ToString()
                        .HostHeaderNo = lineData(4).ToString()
                        .WarehouseCode = lineData(5).ToString()
                        .CompanyCode = lineData(6).ToString()
                        ' The confirm date must be exactly 14 digits with no separators:
                        ' four-digit year, then month, day, hour, minute and second. Any other
                        ' form stores the fixed fallback date below and rejects the file.
                        If Not Date.TryParseExact(lineData(7).ToString(), "yyyyMMddHHmmss", CultureInfo.CurrentCulture, DateTimeStyles.None, .GRNConfirmDt) Then
                            .GRNConfirmDt = New Date(1899, 1, 1)
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"{"Incorrect Date format"} : {lineData(7).ToString()}")
                        End If
                        ' Totals start at zero and grow as each line passes the detail checks, so
                        ' the header totals cover every line of the file.
                        .TotalDiscount = 0
                        .TotalPrice = 0
                        ' The file name is stored without its folder or extension.
                        .FileName = IO.Path.GetFileNameWithoutExtension(Textfile)
                        .AcCompanyID = AcCompanyID
                        .UserID = "PROCESS MANAGER"

                        ' When filtering by WMS company code is on, a file for another company
                        ' stops reading at once. Its batch is still empty, so it is not saved,
                        ' logged or moved, and it stays in ImportPath.
                        If IsImportFileByWMSCompanyCode = "Y" Then
                            If .CompanyCode <> WMSCompanyCode Then
                                Exit While
                            End If
                        End If

                        ' Receipt numbers longer than 20 characters are rejected before anything
                        ' reaches the database.
                        If .ReceiptNo.Length > 20 Then
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Document Number exceded the maximum length of 20 characters")
                        End If

                        ' The receipt number is looked up as an existing goods received note ID. A
                        ' match rejects the file, so a receipt that was already imported is not
                        ' imported again.
                        If IsRecordExist(.ReceiptNo) Then
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Document {.ReceiptNo} already exist")
                        End If

                        If Not IsWarehouseExist(.WarehouseCode) Then
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"WarehouseCode {.WarehouseCode} does not exist")
                        End If

                        ' Only when the header's PO exists is its supplier cached; the detail
                        ' checks compare every other PO's supplier with this cached one.
                        If Not IsPOExist(.HostHeaderNo) Then
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Purchase Order {.HostHeaderNo} does not exist")
                        Else
                            DTPONum.Add(.HostHeaderNo, GetDocumentSupplierID(.HostHeaderNo))
                        End If
                    End With
                End If


                ' Lines are only checked if the header and the line's type and field count
                ' passed. Otherwise the Else branch below logs the file and moves it with
                ' TaskStatus.Err.
                If Not config Then
                    ' Built for every line, the header line included, so the first line also
                    ' becomes the receipt's first item.
                    Dim docDtl As New WMS_AcCusCreditNoteD

                    With docDtl
                        .PONo = lineData(3).ToString()
                        .GRNConfirmDt = docNo.GRNConfirmDt

                        'For Raw Data
                        ' A non-numeric item number, quantity or price rejects the file.
                        Try
                        If lineData(8).ToString() = String.Empty Then
                            ' An empty item number falls back to lineCount, which then also
                            ' selects the PO line that CheckSameStock and CheckBalanceQuantity
                            ' compare against.
                            .HostDetailNo = lineCount
                        Else
                            .HostDetailNo = CInt(lineData(8).ToString())
                        End If

                        .SKU = lineData(9).ToString()
                        .Fullname = lineData(10).ToString()
                        .ReceivedQty = Convert.ToDecimal(lineData(11).ToString())
                        .UOM = lineData(12).ToString()
                        .UnitCostPrice = Convert.ToDecimal(lineData(13).ToString())
                        .DiscountCostPrice = lineData(14).ToString()
                        .TotalPrice = Convert.ToDecimal(lineData(15).ToString())
                        Catch ex As Exception
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect line format: {ex.Message}")
                        End Try
                        ' The discount is cost times quantity minus the line total, rounded by
                        ' DoRoundOffPrice. Example: unit cost 10, quantity 3 and total 27 give 30
                        ' - 27 = 3. A line total above cost times quantity gives a negative
                        ' discount.
                        .DiscountAmount = DoRoundOffPrice(docDtl.UnitCostPrice * docDtl.ReceivedQty - docDtl.TotalPrice)
                        .AcCompanyID = AcCompanyID
                        .UserID = "PROCESS MANAGER"

                        ' Type, receipt number, warehouse and company code must each equal the
                        ' header's value exactly. Only then is the header's value copied into the
                        ' detail, so every queued line carries the header's values.
                        If lineData(0).ToString() = docNo.DocumentType Then
                            docDtl.DocumentType = docNo.DocumentType
                        Else
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Document Type: {lineData(0).ToString()}")
                        End If

                        If lineData(2).ToString() = docNo.ReceiptNo Then
                            docDtl.ReceiptNo = docNo.ReceiptNo
                        Else
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Document No: {lineData(2).ToString()}")
                        End If

                        ' A PO not yet cached must exist and must have the same supplier as
                        ' the one cached under the header's HostHeaderNo. Once accepted, it is cached
                        ' so repeat lines skip the lookup.
                        If Not DTPONum.ContainsKey(docDtl.PONo) Then
                            If IsPOExist(docDtl.PONo) Then
                                Dim CCSupplierID As String = String.Empty
                                ' The supplier is taken from the header PO's cache entry and
                                ' compared with this PO's supplier from GetDocumentSupplierID.
                                DTPONum.TryGetValue(docNo.HostHeaderNo, CCSupplierID)
                                If CCSupplierID = GetDocumentSupplierID(docDtl.PONo) Then
                                    DTPONum.Add(docDtl.PONo, CCSupplierID)
                                Else
                                    config = True
                                    SyncStatus = SyncStatusEnum.Failed
                                    SyncErrorLog.AppendLine($"Purchase Order {docDtl.PONo} contains mismatched Supplier ID")
                                End If
                            Else
                                config = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Purchase Order {lineData(3).ToString()} does not exist")
                            End If
                        End If

                        ' Field 4 need only be a cached or existing PO. Unlike field 3, its
                        ' supplier is not compared and it is not added to the cache, so a repeated
                        ' value repeats the lookup.
                        If DTPONum.ContainsKey(lineData(4).ToString()) Then
                            docDtl.HostHeaderNo = lineData(4).ToString()
                        Else
                            If IsPOExist(lineData(4).ToString()) Then
                                docDtl.HostHeaderNo = lineData(4).ToString()
                            Else
                                config = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"HostHeaderNo {lineData(4).ToString()} does not exist")
                            End If
                        End If

                        If lineData(5).ToString() = docNo.WarehouseCode Then
                            docDtl.WarehouseCode = docNo.WarehouseCode
                        Else
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Warehouse Code: {lineData(5).ToString()}")
                        End If

                        If lineData(6).ToString() = docNo.CompanyCode Then
                            docDtl.CompanyCode = docNo.CompanyCode
                        Else
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Company Code: {lineData(6).ToString()}")
                        End If

                        ' The SKU and unit must exist as stock, and CheckSameStock below must also
                        ' find them on the PO line with the same item number.
                        If Not IsStockExist(docDtl.SKU, docDtl.UOM) Then
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Stock ID {docDtl.SKU} not found")
                        End If

                        ' The PO line is found by this line's own PONo and HostDetailNo, not by
                        ' the header's PO.
                        If Not CheckSameStock(docDtl.PONo, docDtl.HostDetailNo, docDtl.SKU, docDtl.UOM) Then
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Stock ID {docDtl.SKU} and UOM {docDtl.UOM} does not match in PO Document {docDtl.PONo} in Item No {docDtl.HostDetailNo}")
                        End If

                        If Not CheckBalanceQuantity("Purchase Order", docDtl.PONo, docDtl.HostDetailNo, docDtl.ReceivedQty) Then
                            config = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Item Quantity exceeded Balance Quantity in PO Document {docDtl.PONo}, Item No {docDtl.HostDetailNo}")
                        End If

                    End With

                    ' TotalDiscount sums the rounded line discounts, while TotalPrice sums cost
                    ' times quantity rather than the file's line totals. Example: lines of 10 x 3
                    ' and 5 x 2 give a TotalPrice of 40.
                    docNo.TotalDiscount += docDtl.DiscountAmount
                    docNo.TotalPrice += (docDtl.UnitCostPrice * docDtl.ReceivedQty)


                    If Not config Then

                        Dim strSQL As String = $"EXEC [{strStoreProcName_DetailData}] @ReceiptNo#s, @PONo#s, @WarehouseCode#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, @SKU#s, @Fullname#s, @ReceivedQty#n, @UOM#s, @UnitCostPrice#n, @TotalPrice#n, @DiscountAmount#n, @AcCompanyID#s, @AcUserID#s"
                        Dim mySymeTra As New SymeTra(strSQL)

                        With docDtl
                            mySymeTra.SetParameter("ReceiptNo", .ReceiptNo, True)
                            mySymeTra.SetParameter("PONo", .PONo, True)
                            mySymeTra.SetParameter("WarehouseCode", .WarehouseCode, True)
                            mySymeTra.SetParameter("CompanyCode", .CompanyCode, True)
                            ' ItemNo is the running lineCount, while HostDetailNo is the PO item
                            ' from field 8, or the same count when that field is empty.
                            mySymeTra.SetParameter("ItemNo", lineCount)
                            mySymeTra.SetParameter("HostDetailNo", .HostDetailNo)
                            mySymeTra.SetParameter("SKU", .SKU, True)
                            mySymeTra.SetParameter("Fullname", .Fullname, True)
                            mySymeTra.SetParameter("ReceivedQty", .ReceivedQty)
                            mySymeTra.SetParameter("UOM", .UOM, True)
                            mySymeTra.SetParameter("UnitCostPrice", .UnitCostPrice)
                            mySymeTra.SetParameter("TotalPrice", .TotalPrice)
                            mySymeTra.SetParameter("DiscountAmount", .DiscountAmount)
                            mySymeTra.SetParameter("AcCompanyID", .AcCompanyID, True)
                            mySymeTra.SetParameter("AcUserID", .UserID, True)
                        End With

                        ' Only the generated script text is stored here; the save step later runs
                        ' the whole batch as one command.
                        MyBulkCommandText.AppendLine(mySymeTra.GenerateScript(False))

                        ' lineCount rises only for a queued line, so ItemNo counts the accepted
                        ' lines plus any blank lines after the first.
                        lineCount += 1
                        tempData = VarObjReader.ReadLine()
                    Else
                        ' The queued rows are dropped, and the log gets this file's errors
                        ' plus the offending line. The reader is closed first because its open
                        ' handle would block moving the file.
                        MyBulkCommandText.Clear()
                        AddToTaskLog(Textfile, numOfLine, nMasterCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), tempData), File.ReadAllText(Textfile))
                        VarObjReader.Dispose()
                        MoveFile(Textfile, TaskStatus.Err)
                        Exit While
                    End If

                Else
                    ' Same rejection as above, for a line that failed before its detail checks.
                    ' nMasterCount here counts the lines read so far, blanks included, up to the
                    ' failing one.
                    AddToTaskLog(Textfile, numOfLine, nMasterCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), tempData), File.ReadAllText(Textfile))
                    VarObjReader.Dispose()
                    MoveFile(Textfile, TaskStatus.Err)
                    Exit While

                End If


            End While


            ' A rejected file always has config True, so it never reaches this block. The
            ' order matters: the master row is written first, then the whole detail batch in
            ' one command, then posting runs on the finished receipt, all in one transaction.
            If Not config Then
                ' An empty batch means no line was queued, for example a first line of another
                ' type or another company's file, so nothing is saved, logged or moved.
                If MyBulkCommandText.Length > 0 Then
                    SetProgressText(String.Format("Saving Document {0} ...", docNo.ReceiptNo))
                    Application.DoEvents()

                    ' The transaction begins only after every line is validated, so the lookups
                    ' above ran on the same connection outside it.
                    myTransaction = myConnection.BeginTransaction()
                    Try
                    ' The master row is written first, through AddToDocumentMaster, which enlists
                    ' in myTransaction.
                    AddToDocumentMaster(docNo)

                    Dim myDbConn As New SqlClient.SqlCommand(MyBulkCommandText.ToString, myConnection, myTransaction)

                    With myDbConn
                        .CommandType = CommandType.Text
                        .CommandTimeout = 600
                        .ExecuteNonQuery()
                    End With

                    Dim FinalCommandText As New StringBuilder
                    ' Posting runs once for the receipt, after its master and detail rows exist in
                    ' the same transaction. It uses the fixed pfPostSupGoodsReceiveNote procedure,
                    ' not a configurable name.
                    Dim FpMSC As New SymeTra("EXEC dbo.pfPostSupGoodsReceiveNote @DocumentNo#s")
                    FpMSC.SetParameter("DocumentNo", docNo.ReceiptNo, True)
                    FinalCommandText.AppendLine(FpMSC.GenerateScript(False))

                    Dim myDbConnx As New SqlClient.SqlCommand(FinalCommandText.ToString, myConnection, myTransaction)

                    With myDbConnx
                        .CommandType = CommandType.Text
                        .CommandTimeout = 600
                        .ExecuteNonQuery()
                    End With
                    myTransaction.Commit()
                    Catch
                        ' Connection is Nothing once the transaction has finished, so rollback is
                        ' tried only on a live one. The exception is then rethrown, which ends the
                        ' run and leaves this file unlogged and unmoved.
                        If myTransaction.Connection IsNot Nothing Then
                            myTransaction.Rollback()
                        End If
                        Throw
                    Finally
                        myTransaction = Nothing
                    End Try
                    ' Logging and moving happen only after a commit. The reader is closed first so
                    ' the move is not blocked, and the second Dispose in Finally has no further
                    ' effect.
                    AddToTaskLog(Textfile, numOfLine, nMasterCount, 0, String.Empty, File.ReadAllText(Textfile))
                    VarObjReader.Dispose()
                    MoveFile(Textfile, TaskStatus.Processed)
                End If
            End If

            Finally
                ' Runs for every file, including after Exit While and when an exception is thrown,
                ' so the reader is always closed.
                VarObjReader.Dispose()
            End Try

        Next

            ' The bar is filled at the end even when the last file stopped reading early.
            pbarMaster.Position = pbarMaster.Properties.Maximum
        Finally
            myConnection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Returns True when a goods received note master row with this ID exists. If the query throws,
    ''' the error is ignored and True is returned, which rejects the file.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String) As Boolean
        Dim bolResult As Boolean = True

        Try
            Using mySqlDA As New SqlClient.SqlDataAdapter("SELECT 1 AS Result FROM AcSupGoodsReceiveNoteM WHERE AcSupGoodsReceiveNoteMID = @AcSupGoodsReceiveNoteMID", myConnection)
                mySqlDA.SelectCommand.CommandType = CommandType.Text
                mySqlDA.SelectCommand.Parameters.AddWithValue("@AcSupGoodsReceiveNoteMID", paramDocNum)

                Dim myDataTable As New DataTable
                mySqlDA.Fill(myDataTable)

                If myDataTable.Rows.Count = 0 Then
                    bolResult = False
                End If

            End Using

        Catch ex As Exception

        End Try

        IsRecordExist = bolResult
    End Function

    ''' <summary>
    ''' Returns True when a purchase order master row with this ID exists; a query error is likewise
    ''' ignored and yields True. It is used for the header PO, for each line's PONo and for each
    ''' line's HostHeaderNo field.
    ''' </summary>
    Private Function IsPOExist(ByVal paramDocNum As String) As Boolean
        Dim bolResult As Boolean = True

        Try
            Using mySqlDA As New SqlClient.SqlDataAdapter("SELECT 1 AS Result FROM AcSupPurchaseOrderM WHERE AcSupPurchaseOrderMID = @AcSupPurchaseOrderMID", myConnection)
                mySqlDA.SelectCommand.CommandType = CommandType.Text
                mySqlDA.SelectCommand.Parameters.AddWithValue("@AcSupPurchaseOrderMID", paramDocNum)

                Dim myDataTable As New DataTable
                mySqlDA.Fill(myDataTable)

                If myDataTable.Rows.Count = 0 Then
                    bolResult = False
                End If

            End Using

        Catch ex As Exception

        End Try

        IsPOExist = bolResult
    End Function

    ''' <summary>
    ''' Returns True when the PO has a line with this item number, stock ID and unit under the
    ''' task's AcCompanyID. The query is built as text by SymeTra.GenerateScript and run without
    ''' SqlParameters. Unlike the two checks above, a query error here propagates to the caller.
    ''' </summary>
    Private Function CheckSameStock(ByVal paramDocNum As String,
                                    ByVal paramLineNum As Integer,
                                    ByVal paramStockID As String,
                                    ByVal paramUOMID As String) As Boolean
        Dim bolResult As Boolean = True

        Dim mySqlCmd As New SymeTra("SELECT 1 AS Result FROM AcSupPurchaseOrderD WHERE AcSupPurchaseOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        With mySqlCmd
            .SetParameter("DocumentNo", paramDocNum, True)
            .SetParameter("ItemNo", paramLineNum)
            .SetParameter("AcStockID", paramStockID, True)
            .SetParameter("AcStockUOMID", paramUOMID, True)
            .SetParameter("AcCompanyID", AcCompanyID, True)
        End With

        Dim strSQL As String = mySqlCmd.GenerateScript(False)

        Using da As New SqlClient.SqlDataAdapter(strSQL, myConnection)
            da.SelectCommand.CommandType = CommandType.Text

            Dim dt As New DataTable
            da.Fill(dt)

            If dt.Rows.Count = 0 Then
                bolResult = False
            End If

        End Using

        Return bolResult
    End Function

    ''' <summary>
    ''' Returns the discount amount of the matching PO line. It gives 0 when no row matches or the
    ''' column is null, and when several rows match, the last one read wins.
    ''' </summary>
    Private Function GetMatchingItemDiscountAmount(ByVal paramDocNum As String,
                                                   ByVal paramLineNum As Integer,
                                                   ByVal paramStockID As String,
                                                   ByVal paramUOMID As String) As Decimal
        Dim decResult As Decimal = 0

        Dim mySqlCmd As New SymeTra("SELECT ISNULL(ItemDiscountAmount,0) AS ItemDiscountAmount FROM AcSupPurchaseOrderD WHERE AcSupPurchaseOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        With mySqlCmd
            .SetParameter("DocumentNo", paramDocNum, True)
            .SetParameter("ItemNo", paramLineNum)
            .SetParameter("AcStockID", paramStockID, True)
            .SetParameter("AcStockUOMID", paramUOMID, True)
            .SetParameter("AcCompanyID", AcCompanyID, True)
        End With

        Dim strSQL As String = mySqlCmd.GenerateScript(False)

        Using da As New SqlClient.SqlDataAdapter(strSQL, myConnection)
            da.SelectCommand.CommandType = CommandType.Text

            Dim dt As New DataTable
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                decResult = CDec(dr("ItemDiscountAmount"))
            Next

        End Using

        Return decResult
    End Function

    ''' <summary>
    ''' Same lookup as GetMatchingItemDiscountAmount, but returns the line's unit price, with the
    ''' same rules for 0 and for the last row.
    ''' </summary>
    Private Function GetMatchingItemPrice(ByVal paramDocNum As String,
                                          ByVal paramLineNum As Integer,
                                          ByVal paramStockID As String,
                                          ByVal paramUOMID As String) As Decimal
        Dim decResult As Decimal = 0

        Dim mySqlCmd As New SymeTra("SELECT ISNULL(ItemUnitPrice,0) AS ItemUnitPrice FROM AcSupPurchaseOrderD WHERE AcSupPurchaseOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        With mySqlCmd
            .SetParameter("DocumentNo", paramDocNum, True)
            .SetParameter("ItemNo", paramLineNum)
            .SetParameter("AcStockID", paramStockID, True)
            .SetParameter("AcStockUOMID", paramUOMID, True)
            .SetParameter("AcCompanyID", AcCompanyID, True)
        End With

        Dim strSQL As String = mySqlCmd.GenerateScript(False)

        Using da As New SqlClient.SqlDataAdapter(strSQL, myConnection)
            da.SelectCommand.CommandType = CommandType.Text

            Dim dt As New DataTable
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                decResult = CDec(dr("ItemUnitPrice"))
            Next

        End Using

        Return decResult
    End Function

    ''' <summary>
    ''' Returns the PO's supplier ID, or an empty string when the PO is missing or has no supplier.
    ''' DoSyncData compares these strings to keep every PO in a file on one supplier.
    ''' </summary>
    Private Function GetDocumentSupplierID(ByVal paramDocumentNo As String) As String
        Dim strResult As String = String.Empty

        Dim mySqlCmd As New SymeTra("SELECT ISNULL(AcSupplierID,'') AS AcSupplierID FROM AcSupPurchaseOrderM WHERE AcSupPurchaseOrderMID = @DocumentNo#s")

        With mySqlCmd
            .SetParameter("DocumentNo", paramDocumentNo, True)
        End With

        Dim strSQL As String = mySqlCmd.GenerateScript(False)

        Using da As New SqlClient.SqlDataAdapter(strSQL, myConnection)
            da.SelectCommand.CommandType = CommandType.Text

            Dim dt As New DataTable
            da.Fill(dt)

            For Each dr As DataRow In dt.Rows
                strResult = dr("AcSupplierID").ToString()
            Next

        End Using

        Return strResult
    End Function

    ''' <summary>
    ''' Runs the master stored procedure with the header fields and totals. Call it only after
    ''' BeginTransaction, because the command enlists in myTransaction on myConnection.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramCusCreditNoteM As WMS_AcSupGoodsReceiveNoteM)
        Dim MyBulkCommandText As New SqlClient.SqlCommand(strStoreProcName_MasterData, myConnection, myTransaction)

        With MyBulkCommandText
            .CommandType = CommandType.StoredProcedure

            ' below command timeout for SQL server processing is set to 600 seconds = 10 minutes
            ' The value 0 indicates no limit (an endless attempt), avoid using this value.
            .CommandTimeout = 600

            Dim docSOM = paramCusCreditNoteM

            .Parameters.AddWithValue("ReceiptNo", docSOM.ReceiptNo)
            .Parameters.AddWithValue("PONo", docSOM.PONo)
            .Parameters.AddWithValue("HostHeaderNo", docSOM.HostHeaderNo)
            .Parameters.AddWithValue("WarehouseCode", docSOM.WarehouseCode)
            .Parameters.AddWithValue("CompanyCode", docSOM.CompanyCode)
            .Parameters.AddWithValue("GRNConfirmDt", docSOM.GRNConfirmDt)
            .Parameters.AddWithValue("TotalDiscount", docSOM.TotalDiscount)
            .Parameters.AddWithValue("TotalPrice", docSOM.TotalPrice)
            .Parameters.AddWithValue("FileName", docSOM.FileName)
            .Parameters.AddWithValue("AcCompanyID", docSOM.AcCompanyID)
            .Parameters.AddWithValue("AcUserID", docSOM.UserID)

            docSOM = Nothing
            .ExecuteNonQuery()
        End With
    End Sub

End Class

' Imports intercompany return invoices from semicolon-delimited files in the import folder, one
' document per file. The first row supplies the header fields and the first item, and every row
' becomes an item. Each row is checked against a source and a target database through the lookup
' helpers, and the detail procedure calls are queued as script text. Only when the whole file
' passes are the master procedure, the queued details and the posting procedure run in one
' transaction, after which the file moves to the processed or error folder. All helpers share the
' one connection that DoSyncData opens before reading any file and closes at the end.
Imports System.Data.SqlClient
Imports System.Text

Public Class WMSBCSTaskRun_Import_Customer_Invoice_Zalvenix_Interco
    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Shared by every lookup helper and by the save transaction, so the helpers only work while
    ''' DoSyncData holds it open.
    ''' </summary>
    Private myConnection As SqlConnection = New SqlConnection
    ''' <summary>
    ''' Set only while a file is being saved; AddToDocumentMaster attaches its command to it, so
    ''' that method must run after BeginTransaction.
    ''' </summary>
    Private myTransaction As SqlTransaction
    ''' <summary>
    ''' Default procedure names; DoSyncData overwrites both with what GetWMSTaskStoredProcName
    ''' returns for this task, passing these defaults as the third argument.
    ''' </summary>
    Private strStoreProcName_MasterData As String = "pfWMSBCSImportCusInvoiceZalvenixIntercoM"
    Private strStoreProcName_DetailData As String = "pfWMSBCSImportCusInvoiceZalvenixIntercoD"

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As WMSBCSTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        ' The task ID is converted to text in DoSyncData to look up the configured procedure
        ' names.
        Me.AcWMSBCSTaskMID = WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        ' The connection is replaced and opened on each run; the outer Finally closes it even when
        ' an exception escapes the file loop.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        Dim tmHeadSP As String = "MasterData"
        Dim tmDetailSP As String = "DetailData"

        strStoreProcName_MasterData = GetWMSTaskStoredProcName(Me.AcWMSBCSTaskMID.ToString, tmHeadSP, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(Me.AcWMSBCSTaskMID.ToString, tmDetailSP, strStoreProcName_DetailData)

        ' Only files with this extension directly in ImportPath are read; subfolders are ignored.
        Dim ls_files = IO.Directory.GetFiles(ImportPath, "*.zalvenix", IO.SearchOption.TopDirectoryOnly)

        ' An empty folder still writes one task log entry with the import error message, so a run
        ' with nothing to do is recorded.
        If ls_files.Length = 0 Then 'file not found
            AddToTaskLog(String.Empty, ls_files.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If

        For Each file In ls_files
            ' SyncErrorLog keeps growing across files, so its length here marks where this file's
            ' messages begin.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length
            Dim bln_ErrImport As Boolean = False
            Dim stbTemp As New StringBuilder

            SetProgressText("Import Customer Invoice...")

            Dim intImportCount As Integer = 0
            ' The file is read once in full just to size the progress bar; blank lines count
            ' toward the total.
            Dim intTotalRecord As Integer = IO.File.ReadAllLines(file).Length
            pbarMaster.Properties.Maximum = intTotalRecord
            pbarMaster.Position = 0

            Dim SR As New IO.StreamReader(file, System.Text.Encoding.UTF8)
            Try
            Dim strRowData As String
            Dim intRowNum As Integer = 1
            strRowData = SR.ReadLine()

            Dim dt_CusInvoiceM As New WMS_AcCusInvoiceM_ZALVENIX
            With dt_CusInvoiceM
                ' Each pass handles one line; every branch either reads the next line and
                ' continues or leaves the loop.
                Do While strRowData IsNot Nothing
                    intImportCount += 1
                    SetProgressText($"Import Customer Invoice [{intImportCount.ToString} / {intTotalRecord.ToString}]...")
                    pbarMaster.Position += 1
                    ' Lets the form repaint the progress bar during a long file.
                    Application.DoEvents()

                    ' Blank lines are skipped. Before the first data row they leave the item
                    ' counter at 1; after it they advance it, so a data row, a blank and a data
                    ' row give item numbers 1 and 3.
                    If strRowData = String.Empty Then
                        If intRowNum <> 1 Then intRowNum += 1
                        strRowData = SR.ReadLine

                        Continue Do
                    End If

                    ' A header row needs at least 18 fields (indices 0 to 17), and a later row
                    ' uses indices 0 to 5 and 10 to 14; a shorter row raises an index exception
                    ' that leaves through the Finally blocks.
                    Dim strRow As String() = strRowData.Split(";"c)

                    ' A later row of another document type fails the file instead of cutting it
                    ' short.
                    If strRow(0).ToString.ToUpper <> "INTERCO-RETURN" Then
                        ' A first row of another type ends the loop with no error set and nothing
                        ' queued, so nothing is saved, logged or moved for this file.
                        If intRowNum = 1 Then Exit Do
                        bln_ErrImport = True
                        Me.SyncStatus = SyncStatusEnum.Failed
                        Me.SyncErrorLog.AppendLine($"Incorrect Document Type: {strRow(0).ToString}")
                    End If

                    If intRowNum = 1 Then
                        .DocumentType = strRow(0).ToString
                        .OrderType = strRow(1).ToString
                        .SONo = strRow(2).ToString
                        .HostHeaderNo = strRow(3).ToString
                        .WarehouseCode = strRow(4).ToString
                        .CompanyCode = strRow(5).ToString

                        Dim codeTgl As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
                        ' The value must be exactly 14 digits of year, month, day, hour, minute
                        ' and second; on failure a fixed fallback date is stored and the file is
                        ' marked failed.
                        If Not Date.TryParseExact(strRow(6).ToString, "yyyyMMddHHmmss", codeTgl, Globalization.DateTimeStyles.None, .ShippedDt) Then
                            .ShippedDt = #1/1/1899#
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Incorrect Date format : {strRow(6).ToString}")
                        End If

                        .SpecialInstruction = strRow(7).ToString
                        .FromLoc = strRow(8).ToString
                        .ShipToCode = strRow(9).ToString
                        ' UserDef1 names the source database that holds the delivery orders;
                        ' UserDef2 names the target database where the invoice is created.
                        .UserDef1 = strRow(15).ToString
                        .UserDef2 = strRow(16).ToString ' Target DB
                        .VendorCode = strRow(17).ToString
                        .TotalDiscount = 0
                        .TotalPrice = 0

                        .FileName = IO.Path.GetFileNameWithoutExtension(file)
                        .AcCompanyID = AcCompanyID
                        .UserID = "PROCESS MANAGER"

                        ' With company filtering on, a file for another company ends the loop with
                        ' no error, so it is left in the folder untouched.
                        If IsImportFileByWMSCompanyCode = "Y" Then
                            If .CompanyCode <> WMSCompanyCode Then
                                Exit Do
                            End If
                        End If

                        ' Each header check appends its own message and carries on rather than
                        ' stopping, so every header problem is gathered before the error branch
                        ' runs.
                        If Not IsDatabaseExist(.UserDef1) Then
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Source database {.UserDef1} does not exist")
                        End If

                        If Not IsDatabaseExist(.UserDef2) Then
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Target database {.UserDef2} does not exist")
                        End If

                        If .SONo.Length > 20 Then
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                        End If

                        ' IsRecordExist returns True when its query throws, so a failed lookup is
                        ' reported as a duplicate document.
                        If IsRecordExist(.SONo, .UserDef2) Then 'check Sales Order ID if already exists
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Document {.SONo} already exist in database {.UserDef2}")
                        End If

                        'check shipping code if exists
                        If Not IsSubsidiaryLocationExist(.ShipToCode, .UserDef2) Then
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Location {.ShipToCode} does not exist in database {.UserDef2}")
                        End If

                        If Not IsCustomerExist(.VendorCode, .UserDef2) Then
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Customer ID {.VendorCode} does not exist in database {.UserDef2}")
                        End If
                    End If

                    ' On the first row this runs right after the header checks, so the first row
                    ' is both header and first item.
                    If bln_ErrImport = False Then
                        Dim dt_CusInvoiceD As New WMS_AcCusInvoiceD_ZALVENIX

                        dt_CusInvoiceD.HostHeaderNo = strRow(3).ToString
                        dt_CusInvoiceD.ShippedDt = dt_CusInvoiceM.ShippedDt
                        dt_CusInvoiceD.HostDetailNo = strRow(10).ToString
                        dt_CusInvoiceD.SKU = strRow(11).ToString
                        dt_CusInvoiceD.Fullname = strRow(12).ToString
                        ' Converted with the current culture; text that is not a number throws
                        ' here, outside any local Catch.
                        dt_CusInvoiceD.ReceivedQty = Convert.ToDecimal(strRow(13).ToString)
                        dt_CusInvoiceD.UOM = strRow(14).ToString
                        dt_CusInvoiceD.AcCompanyID = AcCompanyID
                        dt_CusInvoiceD.UserID = "PROCESS MANAGER"

                        ' This compare is exact, while the earlier type check is case-insensitive;
                        ' a later row written in different case passes the first check and fails
                        ' here.
                        If strRow(0).ToString = dt_CusInvoiceM.DocumentType Then
                            dt_CusInvoiceD.DocumentType = dt_CusInvoiceM.DocumentType
                        Else
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Incorrect Document Type: {strRow(0).ToString}")
                        End If

                        If strRow(2).ToString = dt_CusInvoiceM.SONo Then
                            dt_CusInvoiceD.SONo = dt_CusInvoiceM.SONo
                        Else
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Incorrect Document No: {strRow(2).ToString}")
                        End If

                        ' The item's HostHeaderNo must be a delivery order in the source database;
                        ' this and the checks below all look at the source or target named in the
                        ' header.
                        If Not IsSourceDocumentExist(dt_CusInvoiceD.HostHeaderNo, dt_CusInvoiceM.UserDef1) Then
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Delivery Order {dt_CusInvoiceD.HostHeaderNo} not found in database {dt_CusInvoiceM.UserDef1}")
                        End If

                        If strRow(4).ToString = dt_CusInvoiceM.WarehouseCode Then
                            dt_CusInvoiceD.WarehouseCode = dt_CusInvoiceM.WarehouseCode
                        Else
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Incorrect Warehouse Code: {strRow(4).ToString}")
                        End If

                        If strRow(5).ToString = dt_CusInvoiceM.CompanyCode Then
                            dt_CusInvoiceD.CompanyCode = dt_CusInvoiceM.CompanyCode
                        Else
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Incorrect Company Code: {strRow(5).ToString}")
                        End If

                        If Not IsDBStockExist(dt_CusInvoiceD.SKU, dt_CusInvoiceD.UOM, dt_CusInvoiceM.UserDef2) Then
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Stock ID {dt_CusInvoiceD.SKU} not found in database {dt_CusInvoiceM.UserDef2}")
                        End If

                        ' HostDetailNo is text but is passed to an Integer parameter, so it must
                        ' convert to a whole number.
                        If Not CheckSameStock(dt_CusInvoiceD.HostHeaderNo, dt_CusInvoiceD.HostDetailNo, dt_CusInvoiceD.SKU, dt_CusInvoiceD.UOM, dt_CusInvoiceM.UserDef1) Then
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Stock ID {dt_CusInvoiceD.SKU} and UOM {dt_CusInvoiceD.UOM} does not match in Delivery Order Document {dt_CusInvoiceD.HostHeaderNo} in Item No {dt_CusInvoiceD.HostDetailNo}")
                        End If

                        ' True means the delivery order line exists with BalanceQuantity at least
                        ' the received quantity; a balance of 10 and a quantity of 12 return False
                        ' and fail the file.
                        If Not IsQuantityOvermatch(dt_CusInvoiceD.HostHeaderNo, dt_CusInvoiceD.HostDetailNo, dt_CusInvoiceD.ReceivedQty, dt_CusInvoiceM.UserDef1) Then
                            bln_ErrImport = True
                            Me.SyncStatus = SyncStatusEnum.Failed
                            Me.SyncErrorLog.AppendLine($"Item Quantity exceeded Balance Quantity in Delivery Order Document {dt_CusInvoiceD.HostHeaderNo}, Item No {dt_CusInvoiceD.HostDetailNo}")
                        End If

                        ' The price is added even when a check above has just failed; the error
                        ' branch then discards everything, so the total only matters for clean
                        ' files.
                        dt_CusInvoiceM.TotalDiscount = 0
                        ' Each line adds its rounded unit price times quantity, for example a unit
                        ' price of 2.50 and a quantity of 4 add 10.00 before rounding. An
                        ' unmatched line adds 0 because GetMatchingItemPrice returns 0.
                        dt_CusInvoiceM.TotalPrice += DoRoundOffPrice(GetMatchingItemPrice(dt_CusInvoiceD.HostHeaderNo, dt_CusInvoiceD.HostDetailNo, dt_CusInvoiceD.SKU, dt_CusInvoiceD.UOM, dt_CusInvoiceM.UserDef1) * dt_CusInvoiceD.ReceivedQty)

                        If Not bln_ErrImport Then 'import detail data
                            ' Nothing is written to the database here; each clean row's procedure
                            ' call is rendered as script text and collected in stbTemp for the
                            ' save step.
                            Dim objCMD As New SymeTra($"EXEC [{QuoteName(strStoreProcName_DetailData)}] @SONo#s, @HostHeaderNo#s, @ItemNo#n, @HostDetailNo#n, @SKU#s, @Fullname#s, @ReceivedQty#n, @UOM#s, @SourceDBName#s, @TargetDBName#s, @AcCompanyID#s, @AcUserID#s")

                            With dt_CusInvoiceD
                                objCMD.SetParameter("SONo", .SONo, True)
                                objCMD.SetParameter("HostHeaderNo", .HostHeaderNo, True)
                                ' ItemNo is the row counter, not a field from the file, so blank
                                ' lines after the first row leave gaps in the numbering.
                                objCMD.SetParameter("ItemNo", intRowNum)
                                objCMD.SetParameter("HostDetailNo", .HostDetailNo)
                                objCMD.SetParameter("SKU", .SKU, True)
                                objCMD.SetParameter("Fullname", .Fullname, True)
                                objCMD.SetParameter("ReceivedQty", .ReceivedQty)
                                objCMD.SetParameter("UOM", .UOM, True)
                                objCMD.SetParameter("SourceDBName", dt_CusInvoiceM.UserDef1, True)
                                objCMD.SetParameter("TargetDBName", dt_CusInvoiceM.UserDef2, True)
                                objCMD.SetParameter("AcCompanyID", .AcCompanyID, True)
                                objCMD.SetParameter("AcUserID", .UserID, True)
                            End With

                            stbTemp.AppendLine(objCMD.GenerateScript(False))

                            intRowNum += 1
                            strRowData = SR.ReadLine

                            Continue Do
                        Else
                            ' Queued detail scripts are dropped, so a file with one bad row writes
                            ' nothing at all.
                            stbTemp.Clear()
                            ' Only the text appended to SyncErrorLog for this file is logged. The
                            ' reader is disposed before MoveFile so the file handle is released
                            ' first.
                            AddToTaskLog(file, intTotalRecord, intImportCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strRowData), IO.File.ReadAllText(file))
                            SR.Dispose()
                            MoveFile(file, TaskStatus.Err)

                            Exit Do
                        End If
                    Else
                        ' Header failures and a later row of another document type land here,
                        ' after every header check has appended its message. One log entry then
                        ' lists all header problems together.
                        AddToTaskLog(file, intTotalRecord, intImportCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strRowData), IO.File.ReadAllText(file))
                        SR.Dispose()
                        MoveFile(file, TaskStatus.Err)

                        Exit Do
                    End If
                Loop

                ' A file is saved only when every row passed and at least one row was queued;
                ' files left by an early exit with no rows queued skip this.
                If bln_ErrImport = False AndAlso stbTemp.Length > 0 Then
                    SetProgressText($"Saving Document {.SONo} ...")
                    Application.DoEvents()

                    ' The order is master procedure, then the detail batch, then posting in the
                    ' target database, in one transaction on the shared connection. A failure
                    ' rolls all three back and sends the file to the error folder.
                    myTransaction = myConnection.BeginTransaction()
                    Try
                    AddToDocumentMaster(dt_CusInvoiceM)

                    ' All queued detail calls run as one batch command inside the transaction,
                    ' with a 600-second timeout.
                    Dim cmdTemp = New SqlCommand(stbTemp.ToString, myConnection, myTransaction)
                    With cmdTemp
                        .CommandType = CommandType.Text
                        .CommandTimeout = 600
                        .ExecuteNonQuery()
                    End With

                    Dim tmpStr As New StringBuilder

                    ' The target database name is bracketed through QuoteName so a closing bracket
                    ' in it cannot end the identifier early.
                    Dim spCMD As New SymeTra($"EXEC [{QuoteName(dt_CusInvoiceM.UserDef2)}].dbo.pfPostCusInvoice @DocumentNo#s")
                    With spCMD
                        .SetParameter("DocumentNo", dt_CusInvoiceM.SONo, True)
                    End With
                    tmpStr.AppendLine(spCMD.GenerateScript(False))

                    Dim cmdSPstr = New SqlCommand(tmpStr.ToString, myConnection, myTransaction)
                    With cmdSPstr
                        .CommandType = CommandType.Text
                        .CommandTimeout = 600
                        .ExecuteNonQuery()
                    End With

                    myTransaction.Commit()
                    Catch ex As Exception
                        ' Connection becomes Nothing once the transaction has already ended, for
                        ' example after the server rolled it back, so the guard skips a second
                        ' rollback.
                        If myTransaction.Connection IsNot Nothing Then myTransaction.Rollback()
                        bln_ErrImport = True
                        Me.SyncStatus = SyncStatusEnum.Failed
                        Me.SyncErrorLog.AppendLine(ex.Message)
                        AddToTaskLog(file, intTotalRecord, intImportCount, 1, ex.Message, IO.File.ReadAllText(file))
                        ' The reader is released before MoveFile; the Finally below disposes it
                        ' again, which a StreamReader allows.
                        SR.Dispose()
                        MoveFile(file, TaskStatus.Err)
                    Finally
                        myTransaction.Dispose()
                        myTransaction = Nothing
                    End Try

                    ' Reached only after Commit; the success entry carries an error count of 0 and
                    ' the file goes to the processed folder.
                    If Not bln_ErrImport Then
                    AddToTaskLog(file, intTotalRecord, intImportCount, 0, String.Empty, IO.File.ReadAllText(file))
                    SR.Dispose()
                    MoveFile(file, TaskStatus.Processed)
                    End If
                End If
            End With
            Finally
                ' Runs on every path, including early exits that leave the file in place and
                ' exceptions from bad rows.
                SR.Dispose()
            End Try
        Next

        Finally
            myConnection.Close()
        End Try
        ' Fills the bar at the end whatever the last file's progress was.
        pbarMaster.Position = pbarMaster.Properties.Maximum
    End Sub

    ''' <summary>
    ''' Looks the name up in the server's database list. The result starts True and turns False only
    ''' when the query runs and finds no row, so a query that throws reports the database as
    ''' present.
    ''' </summary>
    Private Function IsDatabaseExist(ByVal paramDBname As String) As Boolean
        Dim rtnValue As Boolean = True

        Try
            Using da As New SqlDataAdapter("SELECT 1 AS Result FROM master.dbo.sysdatabases WHERE name = @DBname", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.Parameters.AddWithValue("@DBname", paramDBname)

                    Dim dt As New DataTable

                    .Fill(dt)

                    If dt.Rows.Count = 0 Then
                        rtnValue = False
                    End If
                End With
            End Using
        Catch ex As Exception
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' True when AcCusInvoiceMID already holds the document number in the given database. Any
    ''' exception leaves the result True.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String, ByVal paramDBname As String) As Boolean
        Dim rtnValue As Boolean = True

        Try
            Using da As New SqlDataAdapter($"SELECT 1 AS Result FROM [{QuoteName(paramDBname)}]..AcCusInvoiceM WHERE AcCusInvoiceMID = @DocumentNo", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.Parameters.AddWithValue("@DocumentNo", paramDocNum)

                    Dim dt As New DataTable

                    .Fill(dt)

                    If dt.Rows.Count = 0 Then
                        rtnValue = False
                    End If
                End With
            End Using
        Catch ex As Exception
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' Starts False and turns True only on a matching delivery order header, so a query that throws
    ''' reports the source document as missing.
    ''' </summary>
    Private Function IsSourceDocumentExist(ByVal paramDocNum As String, ByVal paramDBname As String) As Boolean
        Dim rtnValue As Boolean = False

        Try
            Using da As New SqlDataAdapter($"SELECT 1 AS Result FROM [{QuoteName(paramDBname)}]..AcCusDeliveryOrderM WHERE AcCusDeliveryOrderMID = @DocumentNo", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.Parameters.AddWithValue("@DocumentNo", paramDocNum)

                    Dim dt As New DataTable

                    .Fill(dt)

                    If dt.Rows.Count > 0 Then
                        rtnValue = True
                    End If
                End With
            End Using
        Catch ex As Exception
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' The location must exist for this task's AcCompanyID, not just by ID. Starts False, so a
    ''' query that throws counts as missing.
    ''' </summary>
    Public Function IsSubsidiaryLocationExist(ByVal paramLocationID As String, ByVal paramDBName As String) As Boolean
        Dim rtnValue As Boolean = False

        Try
            Using da As New SqlDataAdapter($"SELECT 1 AS Result FROM [{QuoteName(paramDBName)}]..AcLocation WHERE AcLocationID = @AcLocationID AND AcCompanyID = @AcCompanyID", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text

                    With .SelectCommand.Parameters
                        .AddWithValue("@AcLocationID", paramLocationID)
                        .AddWithValue("@AcCompanyID", AcCompanyID)
                    End With

                    Dim dt As New DataTable

                    .Fill(dt)

                    If dt.Rows.Count > 0 Then
                        rtnValue = True
                    End If
                End With
            End Using
        Catch ex As Exception
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' Starts True and turns False only when the query runs and finds no customer row, so an
    ''' exception counts as found.
    ''' </summary>
    Private Function IsCustomerExist(ByVal paramCustomerID As String, ByVal paramDBname As String) As Boolean
        Dim rtnValue As Boolean = True

        Try
            Using da As New SqlDataAdapter($"SELECT 1 AS Result FROM [{QuoteName(paramDBname)}]..AcCustomer WHERE AcCustomerID = @AcCustomerID", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.Parameters.AddWithValue("@AcCustomerID", paramCustomerID)

                    Dim dt As New DataTable

                    .Fill(dt)

                    If dt.Rows.Count = 0 Then
                        rtnValue = False
                    End If
                End With
            End Using
        Catch ex As Exception
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' The stock and UOM pair must exist in AcStockCompany for this task's company. Starts False,
    ''' so an exception counts as missing.
    ''' </summary>
    Public Function IsDBStockExist(ByVal paramStockID As String, ByVal paramStockUOMID As String, ByVal paramDBname As String) As Boolean
        Dim rtnValue As Boolean = False

        Try
            Using da As New SqlDataAdapter($"SELECT 1 AS Result FROM [{QuoteName(paramDBname)}]..AcStockCompany WHERE AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID AND AcCompanyID = @AcCompanyID", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text

                    With .SelectCommand.Parameters
                        .AddWithValue("@AcStockID", paramStockID)
                        .AddWithValue("@AcStockUOMID", paramStockUOMID)
                        .AddWithValue("@AcCompanyID", AcCompanyID)
                    End With

                    Dim dt As New DataTable

                    .Fill(dt)

                    If dt.Rows.Count > 0 Then
                        rtnValue = True
                    End If
                End With
            End Using
        Catch ex As Exception
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' True when the delivery order line with this item number carries the same stock, UOM and
    ''' company. Starts True, so an exception counts as a match.
    ''' </summary>
    Private Function CheckSameStock(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String, ByVal paramSourceDatabase As String) As Boolean
        Dim rtnValue As Boolean = True

        Try
            Using da As New SqlDataAdapter($"SELECT 1 AS Result FROM [{QuoteName(paramSourceDatabase)}]..AcCusDeliveryOrderD WHERE AcCusDeliveryOrderMID = @DocumentNo AND ItemNo = @ItemNo AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID AND AcCompanyID = @AcCompanyID", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text

                    With .SelectCommand.Parameters
                        .AddWithValue("DocumentNo", paramDocNum)
                        .AddWithValue("ItemNo", paramLineNum)
                        .AddWithValue("AcStockID", paramStockID)
                        .AddWithValue("AcStockUOMID", paramUOMID)
                        .AddWithValue("AcCompanyID", AcCompanyID)
                    End With

                    Dim dt As New DataTable

                    .Fill(dt)

                    If dt.Rows.Count = 0 Then
                        rtnValue = False
                    End If
                End With
            End Using
        Catch ex As Exception
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' True when the delivery order line still has a balance at least equal to the quantity. Starts
    ''' True, so an exception lets the line pass.
    ''' </summary>
    Private Function IsQuantityOvermatch(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramQuantity As Decimal, ByVal paramSourceDatabase As String) As Boolean
        Dim rtnValue As Boolean = True

        Try
            Using da As New SqlDataAdapter($"SELECT 1 AS Result FROM [{QuoteName(paramSourceDatabase)}]..AcCusDeliveryOrderD WHERE AcCusDeliveryOrderMID = @DocumentNo AND ItemNo = @ItemNo AND BalanceQuantity >= @BalanceQuantity", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text

                    With .SelectCommand.Parameters
                        .AddWithValue("DocumentNo", paramDocNum)
                        .AddWithValue("ItemNo", paramLineNum)
                        .AddWithValue("BalanceQuantity", paramQuantity)
                    End With

                    Dim dt As New DataTable

                    .Fill(dt)

                    If dt.Rows.Count = 0 Then
                        rtnValue = False
                    End If
                End With
            End Using
        Catch ex As Exception
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' Returns the unit price of the first matching delivery order line. The result starts at 0 and
    ''' stays 0 when no line matches or the query throws, including a null price that cannot
    ''' convert.
    ''' </summary>
    Private Function GetMatchingItemPrice(ByVal paramDocNum As String, ByVal paramItemNo As Integer, ByVal paramStockID As String, ByVal paramUOMID As String, ByVal paramDBName As String) As Decimal
        Dim rtnValue As Decimal = Nothing

        Try
            Using da As New SqlDataAdapter($"SELECT ItemUnitPrice FROM [{QuoteName(paramDBName)}]..AcCusDeliveryOrderD WHERE AcCusDeliveryOrderMID = @DocumentNo AND ItemNo = @ItemNo AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID", myConnection)
                With da
                    .SelectCommand.CommandType = CommandType.Text
                    .SelectCommand.Parameters.AddWithValue("@DocumentNo", paramDocNum)
                    .SelectCommand.Parameters.AddWithValue("@ItemNo", paramItemNo)
                    .SelectCommand.Parameters.AddWithValue("@AcStockID", paramStockID)
                    .SelectCommand.Parameters.AddWithValue("@AcStockUOMID", paramUOMID)

                    Dim dt As New DataTable

                    .Fill(dt)

                    If dt.Rows.Count > 0 Then
                        rtnValue = dt.Rows(0).Item("ItemUnitPrice")
                    End If
                End With
            End Using
        Catch ex As Exception
        End Try

        Return rtnValue
    End Function

    ''' <summary>
    ''' Runs the configured master procedure inside myTransaction, so it must be called after
    ''' BeginTransaction on the shared connection.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal CusInvoiceM As WMS_AcCusInvoiceM_ZALVENIX)
        Dim cmd As New SqlCommand(strStoreProcName_MasterData, myConnection)
        With cmd
            .CommandType = CommandType.StoredProcedure
            .CommandTimeout = 600
            .Transaction = myTransaction

            With CusInvoiceM
                cmd.Parameters.AddWithValue("SONo", .SONo)
                cmd.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
                cmd.Parameters.AddWithValue("ShipToCode", .ShipToCode)
                cmd.Parameters.AddWithValue("TotalDiscount", .TotalDiscount)
                ' TotalPrice is the sum built row by row while reading the file; TotalDiscount is
                ' always 0 here.
                cmd.Parameters.AddWithValue("TotalPrice", .TotalPrice)
                cmd.Parameters.AddWithValue("SourceDBName", .UserDef1)
                cmd.Parameters.AddWithValue("TargetDBName", .UserDef2)
                cmd.Parameters.AddWithValue("VendorCode", .VendorCode)
                cmd.Parameters.AddWithValue("AcCompanyID", .AcCompanyID)
                cmd.Parameters.AddWithValue("AcUserID", .UserID)
            End With

            .ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' Doubles each closing bracket so the name can sit inside square brackets, for example a]b
    ''' becomes a]]b; Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function QuoteName(ByVal paramName As String) As String
        Return If(paramName, String.Empty).Replace("]", "]]")
    End Function
End Class

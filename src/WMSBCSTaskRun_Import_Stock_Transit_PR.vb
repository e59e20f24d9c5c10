' Imports stock-transit documents tied to purchase requisitions from semicolon-separated .gi files
' and posts each one. DoSyncData opens one connection and reads each file line by line. The first
' record fills an AcStockTransitM_PR header, and every record, including the first, becomes a
' detail line checked against the database through the private lookup functions. Valid detail
' lines are collected into one script. Only when a whole file passes are the header, the script
' and the posting call run in one transaction, after which the file is logged and moved. The
' lookups need the shared connection open, and AddToDocumentMaster needs myTransaction to have
' been begun.
Imports System.Data.SqlClient
Imports System.Text

Public Class WMSBCSTaskRun_Import_Stock_Transit_Pr
    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Sent as the TransitType argument of every detail stored-procedure call.
    ''' </summary>
    Private Const TransitType As String = "PR"
    ''' <summary>
    ''' Opened in DoSyncData and used by every lookup function, so those functions only work while a
    ''' run is in progress.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Set only while a file that passed every check is being saved; AddToDocumentMaster enlists
    ''' its command in it.
    ''' </summary>
    Private myTransaction As SqlTransaction
    ''' <summary>
    ''' Default procedure names; DoSyncData replaces them with what GetWMSTaskStoredProcName returns
    ''' for this task.
    ''' </summary>
    Dim strStoreProcName_MasterData As String = "pfWMSBCSImportStockTransitM"
    Dim strStoreProcName_DetailData As String = "pfWMSBCSImportStockTransitD"
    ''' <summary>
    ''' Adds nothing to the base behaviour and just passes the trigger method on.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As WMSBCSTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub


    Public Sub New()
        MyBase.New()
        ' This task ID is also the key DoSyncData uses to look up the stored-procedure names.
        AcWMSBCSTaskMID = WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSIT_PR
    End Sub

    ''' <summary>
    ''' Called by the base run. Per file, control ends in exactly one of four ways: the file is
    ''' saved and moved to the processed folder, moved to the error folder with a log entry, left in
    ''' the folder untouched, or an exception stops the whole run.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' One connection is shared by every lookup and save in this run and is closed when the
        ' run ends.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        ' The outer Try/Finally below closes this connection even if a database call throws, which
        ' also stops the remaining files.
        myConnection.Open()
        Try

        Dim strMasterData As String = "MasterData"
        Dim strDetailData As String = "DetailData"

        ' Each value is looked up by task ID and role, with the current field value passed in as
        ' the third argument; the field takes whatever comes back.
        strStoreProcName_MasterData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strMasterData, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strDetailData, strStoreProcName_DetailData)

        ' Only files directly in ImportPath are read, not those in subfolders.
        Dim taskFiles() = IO.Directory.GetFiles(ImportPath, "*.gi", IO.SearchOption.TopDirectoryOnly)
        ' With no files at all, one log entry with zero counts and the import error message is
        ' still written.
        If taskFiles.Length = 0 Then AddToTaskLog(String.Empty, taskFiles.Length, 0, 0, Err_Msg_Import, String.Empty)
        For Each filename In taskFiles
            ' Marks where this file's messages start in the shared error log, so its log entry
            ' holds only them. For example, if 120 characters were already logged, ToString(120,
            ' Length - 120) takes just what this file appended.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length
            Dim hasError As Boolean = False
            Dim queryString As New Text.StringBuilder
            SetProgressText("Import Stock Transit...")
            Dim nCounter As Integer = 0
            ' Counts every line, blank ones included, to match nCounter, which also goes up for
            ' blank lines.
            Dim nTotalLine As Integer = System.IO.File.ReadAllLines(filename).Length
            pbarMaster.Properties.Maximum = nTotalLine
            pbarMaster.Position = 0
            ' Disposed in the Finally below and on every path that moves the file, so the file is
            ' not locked when MoveFile runs.
            Dim readText As New IO.StreamReader(filename, Encoding.UTF8)
            Try
            Dim readLine As String
            ' Holds the next item number, starting at 1. Because it is 1 only until the first
            ' record is accepted, it also marks whether the current record is the header.
            Dim nLoopCount As Integer = 1
            ' Maps each purchase requisition number met in this file to its location ID. The
            ' header's requisition seeds it, and detail lines that name another requisition are
            ' compared against that first entry.
            Dim dctDocHostNoLocID As New Dictionary(Of String, String)
            readLine = readText.ReadLine
            ' One header per file; every later record is checked against the values stored here.
            Dim AcSOStock As New AcStockTransitM_PR
            ' After a non-empty line, every path either reads the next line itself and continues,
            ' or leaves the loop.
            While readLine IsNot Nothing
                nCounter += 1
                SetProgressText(String.Format("Import Stock Transit [{0} / {1}]...", nCounter.ToString, nTotalLine.ToString))
                pbarMaster.Position += 1
                ' Keeps the progress bar and text repainting during a long file.
                Application.DoEvents()

                If readLine = String.Empty Then
                    ' A blank line before the first record changes nothing. After it, a blank line
                    ' uses up an item number: header/detail, blank, detail gives items 1 and 3.
                    If nLoopCount <> 1 Then nLoopCount += 1
                Else
                    ' The header record is read up to index 18, so it needs at least 19 fields.
                    ' Later lines are read only up to index 13. Index 9 must be an integer and
                    ' index 12 a decimal, or the file fails.
                    Dim f() = readLine.Split(new char() {";"c})

                    ' A first line whose first field is not TRANSIT (in any case) ends reading the
                    ' file with nothing queued. A later one fails the file.
                    If f(0).ToString().ToUpper() <> "TRANSIT" Then
                        ' The file is also left in the import folder without a log entry, because
                        ' nothing after the loop moves or logs it.
                        If nLoopCount = 1 Then Exit While
                        hasError = True
                        Me.SyncStatus = SyncStatusEnum.Failed
                        Me.SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", f(0).ToString))
                    End If

                    ' A line with fewer fields than it is read up to fails the file.
                    If f.Length < If(nLoopCount = 1, 19, 14) Then
                        hasError = True
                        Me.SyncStatus = SyncStatusEnum.Failed
                        Me.SyncErrorLog.AppendLine(String.Format("Incorrect number of fields: {0}", f.Length))
                    End If

                    ' The header is filled only from the first record, and only when it passed the
                    ' type and field-count checks.
                    If nLoopCount = 1 AndAlso Not hasError Then
                        With AcSOStock
                            .DocumentType = f(0).ToString
                            .OrderType = f(1).ToString
                            .SONo = f(2).ToString
                            .HostHeaderNo = f(3).ToString
                            .WarehouseCode = f(4).ToString
                            .CompanyCode = f(5).ToString
                            ' The date must be exactly 14 digits in
                            ' year-month-day-hour-minute-second order. Anything else sets a fixed
                            ' placeholder date and fails the file.
                            If Not Date.TryParseExact(f(6).ToString, "yyyyMMddHHmmss", Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, .ShippedDt) Then
                                .ShippedDt = New Date(1899, 1, 1)
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("{0} : {1}", "Incorrect Date format", f(6).ToString))
                            End If
                            .FromLoc = f(7).ToString()
                            .ShipToCode = f(8).ToString
                            ' This is the company's transit location setting. It is empty when
                            ' there is no row or the query throws, and the transit location check
                            ' below then sees that empty value.
                            .TransitLoc = GetTransitLocationID()
                            ' Fields 14 to 18 are read only from the header record, which is why
                            ' the first line needs 19 fields and later lines only 14.
                            .UserDef1 = f(14)
                            .UserDef2 = f(15)
                            .UserDef3 = f(16)
                            .UserDef4 = f(17)
                            .UserDef5 = f(18)
                            .TotalCost = 0
                            .TotalPrice = 0
                            .FileName = IO.Path.GetFileNameWithoutExtension(filename)
                            .UserID = "PROCESS MANAGER"

                            ' When the company filter is on, a file for another company stops
                            ' being read. It is left in the folder unsaved and unmoved, though a
                            ' date error found just before still marks the run failed.
                            If IsImportFileByWMSCompanyCode = "Y" AndAlso .CompanyCode <> WMSCompanyCode Then
                                Exit While
                            End If

                            ' Longer numbers fail the file before anything is saved.
                            If .SONo.Length > 20 Then
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                            End If

                            ' If this lookup throws, it returns True, so the file is then reported
                            ' as a duplicate.
                            If IsRecordExist(.SONo) Then
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Document {0} already exist", .SONo))
                            End If

                            If Not IsWarehouseExist(.WarehouseCode) Then
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("WarehouseCode {0} does not exist in WMS Location", .WarehouseCode))
                            End If

                            ' The from-location has to pass the same warehouse lookup as
                            ' WarehouseCode.
                            If Not IsWarehouseExist(.FromLoc) Then
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Ship To Location {0} does not exist in WMS Location", .FromLoc))
                            End If

                            'Check if Ship From and Ship To exist
                            If Not Me.IsLocationExist(.FromLoc) Then
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Ship From Location {0} does not exist", .FromLoc))
                            End If

                            If Not Me.IsLocationExist(.ShipToCode) Then
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Ship To Location {0} does not exist", .ShipToCode))
                            End If

                            If Not Me.IsLocationExist(.TransitLoc) Then
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Transit Location {0} does not exist", .TransitLoc))
                            End If

                            ' If the lookup throws, it returns True and the requisition is treated
                            ' as existing.
                            If Not Me.IsPRExist(.HostHeaderNo) Then
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Purchase Requisition {0} does not exist", .HostHeaderNo))
                            Else
                                ' The first entry in the map; later detail lines compare their
                                ' requisition's location with this one.
                                dctDocHostNoLocID.Add(.HostHeaderNo, GetDocumentLocationID(.HostHeaderNo))
                            End If

                        End With
                    End If

                    ' Reached for the header record too, so the first line also yields item 1.
                    If hasError = False Then
                        Dim AcSOStockDetail = New AcStockTransitD_PR
                        With AcSOStockDetail
                            .HostHeaderNo = f(3).ToString
                            ' Every detail line carries the header's shipped date, not a date of
                            ' its own.
                            .ShippedDt = AcSOStock.ShippedDt
                            .ShipToCode = f(8).ToString
                            ' CInt and Convert.ToDecimal follow the current culture, so a value
                            ' such as "1,5" for quantity is read according to the machine's
                            ' settings.
                            Try
                            .HostDetailNo = CInt(f(9).ToString)
                            .SKU = f(10).ToString
                            .Fullname = f(11).ToString
                            .ShippedQty = Convert.ToDecimal(f(12).ToString)
                            Catch ex As Exception
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Incorrect line format: {0}", ex.Message))
                                queryString.Clear()
                                ' Only the messages this file added since intErrorLogStart go into
                                ' the log entry, together with the failing line and the whole file
                                ' text.
                                AddToTaskLog(filename, nTotalLine, nCounter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), readLine), System.IO.File.ReadAllText(filename))
                                readText.Dispose()
                                MoveFile(filename, TaskStatus.Err)
                                Exit While
                            End Try
                            .UOM = f(13).ToString
                            .AcCompanyID = Me.AcCompanyID
                            .UserID = "PROCESS MANAGER"

                            ' This comparison is case-sensitive, unlike the TRANSIT check. A
                            ' header typed "transit" followed by a line typed "TRANSIT" fails
                            ' here.
                            If f(0).ToString = AcSOStock.DocumentType Then
                                .DocumentType = AcSOStock.DocumentType
                            Else
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", f(0).ToString))
                            End If

                            If f(2).ToString = AcSOStock.SONo Then
                                .SONo = AcSOStock.SONo
                            Else
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Incorrect Document No: {0}", f(2).ToString))
                            End If

                            ' A line that names a requisition not seen yet must exist and share
                            ' the header requisition's location. With header PR A at location L1,
                            ' a line for PR B at L1 is added to the map, while PR B at L2 fails
                            ' the file.
                            If Not dctDocHostNoLocID.ContainsKey(.HostHeaderNo) Then
                                If IsPRExist(.HostHeaderNo) Then
                                    Dim strLocationID As String = String.Empty
                                    ' Looks up the header's requisition, not this line's, so every
                                    ' requisition in the file is compared with the first one.
                                    dctDocHostNoLocID.TryGetValue(AcSOStock.HostHeaderNo, strLocationID)

                                    If strLocationID = GetDocumentLocationID(.HostHeaderNo) Then
                                        dctDocHostNoLocID.Add(.HostHeaderNo, strLocationID)
                                    Else
                                        hasError = True
                                        Me.SyncStatus = SyncStatusEnum.Failed
                                        Me.SyncErrorLog.AppendLine(String.Format("Purchase Requisition {0} contains mismatched Location ID", .HostHeaderNo))
                                    End If
                                Else
                                    hasError = True
                                    Me.SyncStatus = SyncStatusEnum.Failed
                                    Me.SyncErrorLog.AppendLine(String.Format("Purchase Requisition {0} does not exist", f(3).ToString))
                                End If
                            End If

                            If f(5).ToString = AcSOStock.CompanyCode Then
                                .CompanyCode = AcSOStock.CompanyCode
                            Else
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Incorrect Company Code: {0}", f(5).ToString))
                            End If

                            ' The SKU must exist in this UOM.
                            If Not Me.IsStockExist(.SKU, .UOM) Then
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Stock ID {0} not found", .SKU))
                            End If

                            ' The requisition line given by HostDetailNo must hold the same SKU
                            ' and UOM for this company. Otherwise no row comes back and the file
                            ' fails.
                            If Not Me.CheckSameStock(.HostHeaderNo, .HostDetailNo, .SKU, .UOM) Then
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Stock ID {0} and UOM {1} does not match in PR Document {2} Item No {3}",
                                                                         .SKU, .UOM, .HostHeaderNo, .HostDetailNo))
                            End If

                            ' The shipped quantity must not go above what is still open on that
                            ' requisition line.
                            If Not CheckBalanceQuantity("Purchase Requisition", .HostHeaderNo, .HostDetailNo, .ShippedQty) Then
                                hasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Item Quantity exceeded Balance Quantity in PR Document {0}, Item No {1}",
                                                                         .HostHeaderNo, .HostDetailNo))
                            End If

                            ' Each line's amount is rounded before it is added, so the totals are
                            ' a sum of rounded line amounts. For example, 3 × 2.50 plus 2 × 1.20
                            ' gives 7.50 + 2.40 = 9.90 when rounding leaves those amounts as they
                            ' are.
                            AcSOStock.TotalCost += Me.DoRoundOffPrice(GetStockCost(.SKU, .UOM) * .ShippedQty)
                            AcSOStock.TotalPrice += Me.DoRoundOffPrice(GetItemPrice(.SKU, .UOM) * .ShippedQty)
                            If hasError = False Then
                                ' Each accepted line adds one EXEC of the detail procedure to the
                                ' script. Nothing runs until the whole file has passed.
                                Dim scmd = New SymeTra(String.Format("EXEC [{0}] @TransitType#s, @DocumentNo#s, @HostHeaderNo#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, @SKU#s, @Fullname#s, @ItemQuantity#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData))
                                With AcSOStockDetail
                                    scmd.SetParameter("TransitType", WMSBCSTaskRun_Import_Stock_Transit_Pr.TransitType, True)
                                    scmd.SetParameter("DocumentNo", .SONo, True)
                                    scmd.SetParameter("HostHeaderNo", .HostHeaderNo, True)
                                    scmd.SetParameter("CompanyCode", .CompanyCode, True)
                                    ' The item number comes from nLoopCount, so it follows file
                                    ' order, including any gaps left by blank lines.
                                    scmd.SetParameter("ItemNo", nLoopCount)
                                    scmd.SetParameter("HostDetailNo", .HostDetailNo)
                                    scmd.SetParameter("SKU", .SKU, True)
                                    scmd.SetParameter("Fullname", .Fullname, True)
                                    scmd.SetParameter("ItemQuantity", .ShippedQty)
                                    scmd.SetParameter("UOM", .UOM, True)
                                    scmd.SetParameter("AcCompanyID", .AcCompanyID, True)
                                    scmd.SetParameter("AcUserID", .UserID, True)
                                End With
                                queryString.AppendLine(scmd.GenerateScript(False))
                                nLoopCount += 1
                                ' Reads the next line here and continues, skipping the read at the
                                ' bottom of the loop so that no line is passed over.
                                readLine = readText.ReadLine
                                Continue While
                            End If
                            ' A detail line that failed validation throws away everything queued
                            ' so far, so no part of the file is saved.
                            queryString.Clear()
                            AddToTaskLog(filename, nTotalLine, nCounter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), readLine), System.IO.File.ReadAllText(filename))
                            readText.Dispose()
                            MoveFile(filename, TaskStatus.Err)
                            Exit While
                        End With
                    Else
                        ' Reached when the header record or a later line's type or field count
                        ' failed.
                        AddToTaskLog(filename, nTotalLine, nCounter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), readLine), System.IO.File.ReadAllText(filename))
                        readText.Dispose()
                        MoveFile(filename, TaskStatus.Err)
                        Exit While
                    End If
                End If
                ' Only blank lines get here, since every non-empty line either continues or leaves
                ' the loop above.
                readLine = readText.ReadLine
            End While

            ' Saves only when the loop ended without errors and at least one detail was queued. An
            ' early exit with nothing queued saves nothing.
            If Not hasError AndAlso queryString.Length > 0 Then
                SetProgressText(String.Format("Saving Document {0} ...", AcSOStock.SONo))
                Application.DoEvents()
                ' The header, the detail batch and the posting call share this transaction. If one
                ' of them throws, nothing is committed, and closing the connection in the outer
                ' Finally rolls it back.
                myTransaction = myConnection.BeginTransaction()
                ' The header is written first, then the detail batch, and posting runs last so it
                ' sees both within the same transaction.
                AddToDocumentMaster(AcSOStock)
                '' save to database
                
                Dim cmd As New SqlCommand(queryString.ToString, myConnection, myTransaction) With {.CommandType = CommandType.Text, .CommandTimeout = 600}
                ' All queued detail EXEC statements run as one batch, with a 600-second timeout.
                cmd.ExecuteNonQuery()

                ''''''Posting Transit
                Dim nStockTransitQueryString As New StringBuilder
                ' Posts the stock transit for the document number just saved.
                Dim nStockTransitPostCommand As New SymeTra("EXEC dbo.pfPostStockTransit @DocumentNo#s")
                nStockTransitPostCommand.SetParameter("DocumentNo", AcSOStock.SONo, True)
                nStockTransitQueryString.AppendLine(nStockTransitPostCommand.GenerateScript(False))
                Dim nStockTransitPostCmd As New SqlCommand(nStockTransitQueryString.ToString, myConnection, myTransaction) With {.CommandType = CommandType.Text, .CommandTimeout = 600}
                nStockTransitPostCmd.ExecuteNonQuery()
                myTransaction.Commit()

                ' A success entry with zero errors; the reader is released next so MoveFile can
                ' take the file.
                AddToTaskLog(filename, nTotalLine, nCounter, 0, String.Empty, System.IO.File.ReadAllText(filename))
                readText.Dispose()
                MoveFile(filename, TaskStatus.Processed)
            End If
            Finally
                ' Also runs after the paths that already disposed the reader, and releases the
                ' file if an exception escapes.
                readText.Dispose()
            End Try
        Next
        Finally
            ' Closes the shared connection whether or not a file threw.
            myConnection.Close()
        End Try
        ' Fills the bar when all files are done, even if the last file stopped early.
        pbarMaster.Position = pbarMaster.Properties.Maximum
    End Sub

    ''' <summary>
    ''' Returns the company's transit location, or empty when there is no row or the query throws,
    ''' because the exception is swallowed. If several rows come back, the last one is used.
    ''' </summary>
    Private Function GetTransitLocationID() As String
        Dim nTransitLoc As String = String.Empty
        Try
            Using sqlAdapt As New SqlDataAdapter("SELECT AcLocationIDTransit FROM AcCompanySystemSetting WHERE AcCompanyID = @AcCompanyID", myConnection)
                sqlAdapt.SelectCommand.CommandType = CommandType.Text
                sqlAdapt.SelectCommand.Parameters.AddWithValue("@AcCompanyID", AcCompanyID)
                Dim sqlDataTable As New DataTable()
                sqlAdapt.Fill(sqlDataTable)
                For Each currentRow As DataRow In sqlDataTable.Rows
                    nTransitLoc = currentRow("AcLocationIDTransit").ToString
                Next
            End Using
        Catch ex As Exception

        End Try
        Return nTransitLoc
    End Function

    ''' <summary>
    ''' Looks the number up in AcStockTransitM. It starts at True and turns False only when the
    ''' query runs and finds no row, so any error makes the document count as existing.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String) As Boolean
        Dim result As Boolean = True
        Try
            Using sqlAdapt As New SqlDataAdapter("SELECT 1 AS Result FROM AcStockTransitM WHERE AcStockTransitMID = @AcStockTransitMID", myConnection)
                sqlAdapt.SelectCommand.CommandType = CommandType.Text
                sqlAdapt.SelectCommand.Parameters.AddWithValue("@AcStockTransitMID", paramDocNum)
                Dim sqlDataTable As New DataTable()
                sqlAdapt.Fill(sqlDataTable)
                If sqlDataTable.Rows.Count = 0 Then result = False
            End Using
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Looks the number up in AcSupPurchaseOrderReqM. Because it starts at True and the exception
    ''' is swallowed, a failing query counts as the requisition existing.
    ''' </summary>
    Private Function IsPRExist(ByVal paramDocNum As String) As Boolean
        Dim result As Boolean = True
        Try
            Using sqlAdapt As New SqlDataAdapter("SELECT 1 AS Result FROM AcSupPurchaseOrderReqM WHERE AcSupPurchaseOrderReqMID = @AcSupPurchaseOrderReqMID", myConnection)
                sqlAdapt.SelectCommand.CommandType = CommandType.Text
                sqlAdapt.SelectCommand.Parameters.AddWithValue("@AcSupPurchaseOrderReqMID", paramDocNum)
                Dim sqlDataTable As New DataTable()
                sqlAdapt.Fill(sqlDataTable)
                If sqlDataTable.Rows.Count = 0 Then result = False
            End Using
        Catch ex As Exception

        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns True only when the requisition has a line with this item number, stock, UOM and
    ''' company. There is no Try, so a query error propagates out of DoSyncData.
    ''' </summary>
    Private Function CheckSameStock(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Boolean
        Dim result As Boolean = True
        Dim cmd As New SymeTra("SELECT 1 AS Result FROM AcSupPurchaseOrderReqD WHERE AcSupPurchaseOrderReqMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        cmd.SetParameter("DocumentNo", paramDocNum, True)
        cmd.SetParameter("ItemNo", paramLineNum)
        cmd.SetParameter("AcStockID", paramStockID, True)
        cmd.SetParameter("AcStockUOMID", paramUOMID, True)
        cmd.SetParameter("AcCompanyID", AcCompanyID, True)
        ' The parameter values are put into generated SQL text, which is then run as a plain text
        ' command.
        Dim sqlcmd = cmd.GenerateScript(False)
        Using sqlAdapt As New SqlDataAdapter(sqlcmd, myConnection)
            sqlAdapt.SelectCommand.CommandType = CommandType.Text
            Dim sqlDataTable As New DataTable()
            sqlAdapt.Fill(sqlDataTable)
            If sqlDataTable.Rows.Count = 0 Then result = False
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Returns the requisition's location ID. ISNULL turns a null into empty, and a missing
    ''' requisition also gives empty, so those two cases compare equal at the location check. Errors
    ''' propagate.
    ''' </summary>
    Private Function GetDocumentLocationID(ByVal paramDocumentNo As String) As String
        Dim result As String = String.Empty
        Dim cmd As New SymeTra("SELECT ISNULL(AcLocationID,'') AS AcLocationID FROM AcSupPurchaseOrderReqM WHERE AcSupPurchaseOrderReqMID = @DocumentNo#s")
        cmd.SetParameter("DocumentNo", paramDocumentNo, True)
        Dim sqlcmd = cmd.GenerateScript(False)
        Using sqlAdapt As New SqlDataAdapter(sqlcmd, myConnection)
            sqlAdapt.SelectCommand.CommandType = CommandType.Text
            Dim sqlDataTable As New DataTable()
            sqlAdapt.Fill(sqlDataTable)
            For Each currentRow As DataRow In sqlDataTable.Rows
                result = currentRow("AcLocationID").ToString
            Next
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Runs the master procedure inside myTransaction, so it must be called after BeginTransaction
    ''' and before Commit. The task's AcCompanyID is sent, not the object's property, and
    ''' SpecialInstruction is always sent empty.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramStockTransitM As AcStockTransitM_PR)
        Dim cmd As New SqlCommand(strStoreProcName_MasterData, myConnection, myTransaction) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
        With paramStockTransitM
            cmd.Parameters.AddWithValue("DocumentNo", .SONo)
            cmd.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            cmd.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            cmd.Parameters.AddWithValue("DocumentDate", .ShippedDt)
            cmd.Parameters.AddWithValue("FromLoc", .FromLoc)
            cmd.Parameters.AddWithValue("ToLoc", .ShipToCode)
            cmd.Parameters.AddWithValue("TransitLoc", .TransitLoc)
            cmd.Parameters.AddWithValue("SpecialInstruction", String.Empty)
            cmd.Parameters.AddWithValue("UserDef1", .UserDef1)
            cmd.Parameters.AddWithValue("UserDef2", .UserDef2)
            cmd.Parameters.AddWithValue("UserDef3", .UserDef3)
            cmd.Parameters.AddWithValue("UserDef4", .UserDef4)
            cmd.Parameters.AddWithValue("UserDef5", .UserDef5)
            cmd.Parameters.AddWithValue("TotalCost", .TotalCost)
            cmd.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            cmd.Parameters.AddWithValue("FileName", .FileName)
            cmd.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
            cmd.Parameters.AddWithValue("AcUserID", .UserID)
        End With
        cmd.ExecuteNonQuery()
    End Sub

End Class

''' <summary>
''' Carries the header values read from a file's first record, plus the cost and price totals built
''' up line by line, to AddToDocumentMaster.
''' </summary>
Public Class AcStockTransitM_PR
    Public Sub New()

    End Sub

    Public Property DocumentType As String

    Public Property OrderType As String

    Public Property SONo As String

    Public Property HostHeaderNo As String

    Public Property WarehouseCode As String

    Public Property CompanyCode As String

    ''' <summary>
    ''' Also copied onto every detail line of the file.
    ''' </summary>
    Public Property ShippedDt As Date

    Public Property FromLoc As String

    Public Property ShipToCode As String

    ''' <summary>
    ''' Comes from the company's transit setting rather than from the file.
    ''' </summary>
    Public Property TransitLoc As String

    Public Property UserDef1 As String

    Public Property UserDef2 As String

    Public Property UserDef3 As String

    Public Property UserDef4 As String

    Public Property UserDef5 As String

    ''' <summary>
    ''' Sum of the rounded per-line amounts; starts at zero for each file.
    ''' </summary>
    Public Property TotalCost As Decimal

    Public Property TotalPrice As Decimal

    ''' <summary>
    ''' The file name without its extension, sent as FileName to the master procedure.
    ''' </summary>
    Public Property FileName As String

    ''' <summary>
    ''' The import task does not fill this; AddToDocumentMaster sends the task's own company ID
    ''' instead.
    ''' </summary>
    Public Property AcCompanyID As String

    Public Property UserID As String
End Class

' Imports semicolon-separated *.zalvenix files from ImportPath as stock transit documents, one
' document per file. The first TRANSIT line fills and checks the shared header object against the
' database. Every line, that first one included, becomes a detail line whose EXEC script is
' collected in a StringBuilder. Nothing is written until the whole file passes. Then the header
' procedure, the collected detail batch and pfPostStockTransit run in one transaction on the
' connection opened by DoSyncData, and the file is moved to Processed. Any check failure logs the
' file's own messages and moves it to Err with no database writes.
Imports System.Data.SqlClient
Imports System.Text

Public Class WMSBCSTaskRun_Import_Stock_Transit_Zalvenix : Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Sent as the TransitType parameter of every detail row this task writes.
    ''' </summary>
    Const TransitType As String = "ZALVENIX"
    ''' <summary>
    ''' Replaced and opened at the start of each DoSyncData run and closed in its Finally.
    ''' GetTransitLocationID, IsRecordExist and AddToDocumentMaster all query through it, so they
    ''' only work inside a run.
    ''' </summary>
    Private myConnection As SqlConnection = New SqlConnection
    ''' <summary>
    ''' Set only while a file is being saved. AddToDocumentMaster attaches its command to it, and
    ''' the save block clears it afterwards.
    ''' </summary>
    Private myTransaction As SqlTransaction
    ''' <summary>
    ''' Each run passes these names to GetWMSTaskStoredProcName and stores the result back here.
    ''' </summary>
    Private strStoreProcName_MasterData As String = "pfWMSBCSImportStockTransitM"
    Private strStoreProcName_DetailData As String = "pfWMSBCSImportStockTransitD"

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' This task ID is the key used to look up the stored procedure names at the start of
        ' DoSyncData.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        ' A new connection per run. The Finally at the end of this method closes it on every exit,
        ' including exceptions.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        Dim strSubModule1 As String = "MasterData"
        Dim strSubModule2 As String = "DetailData"
        strStoreProcName_MasterData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strSubModule1, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString(), strSubModule2, strStoreProcName_DetailData)

        ' Only files directly in ImportPath are read. Subfolders are not searched.
        Dim strFiles As String() = System.IO.Directory.GetFiles(ImportPath, "*.zalvenix", IO.SearchOption.TopDirectoryOnly)
        ' With no files, one log entry with Err_Msg_Import and zero counts is written, and the
        ' loop below does nothing.
        If strFiles.Length = 0 Then AddToTaskLog(String.Empty, strFiles.Length, 0, 0, Err_Msg_Import, String.Empty)

        For Each sItem As String In strFiles
            ' SyncErrorLog is shared by all files. Remembering its length here lets each log call
            ' below pass only the messages added for this file.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length
            ' Once set, this flag stays set for the file. The loop then logs the file, moves it to
            ' Err and exits, and the save block is skipped.
            Dim bIsError As Boolean = False
            ' Collects the detail scripts for this file only. They run later in one batch, and
            ' only if every line passed.
            Dim strSQLCommand As New StringBuilder

            SetProgressText("Import Stock Transit...")
            Dim lngCount As Integer = 0
            ' The file is read once in full just to count its lines, blank ones included, for the
            ' progress bar.
            Dim lngLine As Integer = System.IO.File.ReadAllLines(sItem).Length
            pbarMaster.Properties.Maximum = lngLine
            pbarMaster.Position = 0
            Dim myFile As New System.IO.StreamReader(sItem, System.Text.Encoding.UTF8)
            Try
            Dim sLine As String
            ' Stays 1 until the first line is accepted, so that line is read as the header. Blank
            ' lines before it leave iSeq at 1, and blank lines after it only raise it further.
            Dim iSeq As Integer = 1
            ' The one header object for this file. Every later detail line is compared with it,
            ' and the detail totals are added to it.
            Dim myStockTransitM_Zalvenix As New AcStockTransitM_ZALVENIX
            sLine = myFile.ReadLine()

            Do Until sLine Is Nothing
                lngCount = lngCount + 1
                SetProgressText(String.Format("Import Stock Transit [{0} / {1}]...", lngCount.ToString(), lngLine.ToString()))
                pbarMaster.Position += 1
                Application.DoEvents()

                ' Blank lines are skipped but still move the progress bar.
                If sLine = String.Empty Then
                    If iSeq <> 1 Then
                        iSeq = iSeq + 1
                    End If
                    sLine = myFile.ReadLine()
                    Continue Do
                Else
                    Dim myArray As String() = sLine.Split(";"c)
                    ' A first line whose first field is not TRANSIT, in any letter case, stops
                    ' reading with nothing collected. A later one fails the file.
                    If myArray(0).ToString().ToUpper() <> "TRANSIT" Then
                        ' Here bIsError is False and no scripts exist, so the save block is
                        ' skipped and the file is neither logged nor moved. It stays in
                        ' ImportPath.
                        If iSeq = 1 Then Exit Do
                        bIsError = True
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", myArray(0).ToString()))
                    End If

                    ' The first TRANSIT line holds the header in fields 0–8 and is also the first
                    ' detail line in fields 9–13, so every line needs at least 14
                    ' semicolon-separated fields. A shorter one fails the file.
                    If myArray.Length < 14 Then
                        bIsError = True
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine(String.Format("Incorrect number of fields: {0}", myArray.Length))
                    End If

                    ' Header fields are taken only from the first accepted line, and only if that
                    ' line passed the type and length checks.
                    If iSeq = 1 AndAlso Not bIsError Then
                        With myStockTransitM_Zalvenix
                            .DocumentType = myArray(0).ToString()
                            .OrderType = myArray(1).ToString()
                            .SONo = myArray(2).ToString()
                            .WarehouseCode = myArray(3).ToString()
                            .CompanyCode = myArray(4).ToString()
                            ' The date must be exactly 14 digits, year, month, day, hour, minute
                            ' and second, with no separators. Anything else fails the file.
                            If Date.TryParseExact(myArray(5).ToString(), "yyyyMMddHHmmss", Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, .ShippedDt) = False Then
                                .ShippedDt = New Date(1899, 1, 1)
                                bIsError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("{0} : {1}", "Incorrect Date format", myArray(5).ToString()))
                            End If
                            .SpecialInstruction = myArray(6).ToString()
                            .FromLoc = myArray(7).ToString()
                            .ShipToCode = myArray(8).ToString()
                            ' Queried again for each file. An empty result is not checked here.
                            .TransitLoc = GetTransitLocationID()
                            .TotalCost = 0
                            .TotalPrice = 0
                            ' The file name is stored without its .zalvenix extension.
                            .FileName = IO.Path.GetFileNameWithoutExtension(sItem)
                            .UserID = "PROCESS MANAGER"

                            ' A file for another company leaves the loop with no error and no
                            ' scripts. It is skipped quietly and left in ImportPath.
                            If IsImportFileByWMSCompanyCode = "Y" Then
                                If .CompanyCode <> WMSCompanyCode Then Exit Do
                            End If

                            ' All the header checks below run even after one fails, so every
                            ' problem is logged before the Else at the end of the loop rejects the
                            ' file.
                            If .SONo.Length > 20 Then
                                bIsError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                            End If
                            ' IsRecordExist also returns True when its query throws, so a database
                            ' error is reported here as a duplicate document.
                            If IsRecordExist(.SONo) Then
                                bIsError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Document {0} already exist", .SONo))
                            End If
                            If IsWarehouseExist(.WarehouseCode) = False Then
                                bIsError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("WarehouseCode {0} does not exist in WMS Location", .WarehouseCode))
                            End If
                            ' ShipToCode must exist both as a warehouse and, below, as a location.
                            If IsWarehouseExist(.ShipToCode) = False Then
                                bIsError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Ship To Code {0} does not exist in WMS Location", .ShipToCode))
                            End If
                            If IsLocationExist(.FromLoc) = False Then
                                bIsError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Ship From Location {0} does not exist", .FromLoc))
                            End If
                            If IsLocationExist(.ShipToCode) = False Then
                                bIsError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine(String.Format("Ship To Location {0} does not exist", .ShipToCode))
                            End If
                        End With

                    End If

                    If bIsError = False Then

                        Dim myStockTransitD_Zalvenix As New AcStockTransitD_ZALVENIX
                        ' Detail lines get their ship date from the header, not from their own
                        ' field 5.
                        myStockTransitD_Zalvenix.ShippedDt = myStockTransitM_Zalvenix.ShippedDt
                        ' Convert.ToDecimal parses with the current culture, so the decimal
                        ' separator in the file must match the machine settings. A non-numeric
                        ' item number or quantity fails the file.
                        Try
                        ' This number is sent as both ItemNo and HostDetailNo.
                        myStockTransitD_Zalvenix.HostDetailNo = CInt(myArray(9).ToString())
                        myStockTransitD_Zalvenix.SKU = myArray(10).ToString()
                        myStockTransitD_Zalvenix.Fullname = myArray(11).ToString()
                        myStockTransitD_Zalvenix.ReceivedQty = Convert.ToDecimal(myArray(12).ToString())
                        Catch ex As Exception
                            bIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect line format: {0}", ex.Message))
                            strSQLCommand.Clear()
                            ' The scripts are dropped, and the log gets this file's messages plus
                            ' the failing line and the whole file text.
                            AddToTaskLog(sItem, lngLine, lngCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), sLine), System.IO.File.ReadAllText(sItem))
                            ' The reader is closed before MoveFile, so the file is no longer held
                            ' open while it moves.
                            myFile.Dispose()
                            MoveFile(sItem, TaskStatus.Err)
                            Exit Do
                        End Try
                        myStockTransitD_Zalvenix.UOM = myArray(13).ToString()
                        myStockTransitD_Zalvenix.AcCompanyID = AcCompanyID
                        myStockTransitD_Zalvenix.UserID = "PROCESS MANAGER"

                        ' This comparison is case-sensitive, while the TRANSIT check above is not.
                        ' A header read as "TRANSIT" followed by a line starting "transit" passes
                        ' that check but fails here. On the first line each field is compared with
                        ' itself, so these checks always pass there. Fields 1 and 5 to 8 of later
                        ' lines are never compared.
                        If myArray(0).ToString() = myStockTransitM_Zalvenix.DocumentType Then
                            myStockTransitD_Zalvenix.DocumentType = myStockTransitM_Zalvenix.DocumentType
                        Else
                            bIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", myArray(0).ToString()))
                        End If
                        If myArray(2).ToString() = myStockTransitM_Zalvenix.SONo Then
                            myStockTransitD_Zalvenix.SONo = myStockTransitM_Zalvenix.SONo
                        Else
                            bIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Document No: {0}", myArray(2).ToString()))
                        End If
                        If myArray(3).ToString() = myStockTransitM_Zalvenix.WarehouseCode Then
                            myStockTransitD_Zalvenix.WarehouseCode = myStockTransitM_Zalvenix.WarehouseCode
                        Else
                            bIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Warehouse Code: {0}", myArray(3).ToString()))
                        End If
                        If myArray(4).ToString() = myStockTransitM_Zalvenix.CompanyCode Then
                            myStockTransitD_Zalvenix.CompanyCode = myStockTransitM_Zalvenix.CompanyCode
                        Else
                            bIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Company Code: {0}", myArray(4).ToString()))
                        End If

                        ' The stock check uses both SKU and UOM, so a known SKU with an unknown
                        ' UOM fails the file.
                        If IsStockExist(myStockTransitD_Zalvenix.SKU, myStockTransitD_Zalvenix.UOM) = False Then
                            bIsError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Stock ID {0} not found", myStockTransitD_Zalvenix.SKU))
                        End If

                        With myStockTransitM_Zalvenix
                            ' Each line's cost times quantity is rounded by DoRoundOffPrice before
                            ' it is added. The total is therefore the sum of rounded line amounts,
                            ' not a rounded sum.
                            .TotalCost += DoRoundOffPrice(GetStockCost(myStockTransitD_Zalvenix.SKU, myStockTransitD_Zalvenix.UOM) * myStockTransitD_Zalvenix.ReceivedQty)
                            .TotalPrice += DoRoundOffPrice(GetItemPrice(myStockTransitD_Zalvenix.SKU, myStockTransitD_Zalvenix.UOM) * myStockTransitD_Zalvenix.ReceivedQty)
                        End With
                        If bIsError = False Then
                            ' Only the script text is built here. It runs later inside the save
                            ' transaction, after the header exists.
                            Dim pCmd As New SymeTra(
                                String.Format("EXEC [{0}] @TransitType#s, @DocumentNo#s, @HostHeaderNo#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, @SKU#s, @Fullname#s, @ItemQuantity#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData))

                            With myStockTransitD_Zalvenix
                                pCmd.SetParameter("TransitType", TransitType, True)
                                pCmd.SetParameter("DocumentNo", .SONo, True)
                                ' This task always sends an empty HostHeaderNo.
                                pCmd.SetParameter("HostHeaderNo", String.Empty, True)
                                pCmd.SetParameter("CompanyCode", .CompanyCode, True)
                                pCmd.SetParameter("ItemNo", .HostDetailNo)
                                pCmd.SetParameter("HostDetailNo", .HostDetailNo)
                                pCmd.SetParameter("SKU", .SKU, True)
                                pCmd.SetParameter("Fullname", .Fullname, True)
                                pCmd.SetParameter("ItemQuantity", .ReceivedQty)
                                pCmd.SetParameter("UOM", .UOM, True)
                                pCmd.SetParameter("AcCompanyID", .AcCompanyID, True)
                                pCmd.SetParameter("AcUserID", .UserID, True)
                            End With
                            strSQLCommand.AppendLine(pCmd.GenerateScript(False))
                            ' Raising iSeq keeps later lines from being read as the header.
                            iSeq = iSeq + 1
                            sLine = myFile.ReadLine()
                            Continue Do
                        Else
                            ' A detail check failed, so the whole file is rejected and none of its
                            ' collected lines are kept.
                            strSQLCommand.Clear()
                            AddToTaskLog(sItem, lngLine, lngCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), sLine), System.IO.File.ReadAllText(sItem))
                            myFile.Dispose()
                            MoveFile(sItem, TaskStatus.Err)
                            Exit Do
                        End If
                    Else
                        ' Reached when a header check failed, or when the line is short or of
                        ' another type. Every check above runs first, so the log lists all header
                        ' problems together.
                        AddToTaskLog(sItem, lngLine, lngCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), sLine), System.IO.File.ReadAllText(sItem))
                        myFile.Dispose()
                        MoveFile(sItem, TaskStatus.Err)
                        Exit Do
                    End If
                End If
            Loop

            ' A file is saved only when no check failed and at least one detail script was
            ' collected.
            If bIsError = False Then
                If strSQLCommand.Length > 0 Then
                    SetProgressText($"Saving Document {myStockTransitM_Zalvenix.SONo} ...")
                    Application.DoEvents()
                    ' One transaction covers the header procedure, the detail batch and the
                    ' posting, so they commit or roll back together.
                    myTransaction = myConnection.BeginTransaction()
                    Try
                    ' This must run after BeginTransaction. Its command takes myTransaction, and
                    ' SqlClient refuses to run a command without it while the connection has a
                    ' pending local transaction.
                    AddToDocumentMaster(myStockTransitM_Zalvenix)
                    Dim myCmd As SqlCommand = New SqlCommand(strSQLCommand.ToString(), myConnection) With {.CommandType = CommandType.Text, .CommandTimeout = 600, .Transaction = myTransaction}
                    myCmd.ExecuteNonQuery()

                    Dim strSQLCommands As New StringBuilder
                    ' Posting runs last, after the header and all detail rows exist within the
                    ' same transaction.
                    Dim cmd As New SymeTra("EXEC dbo.pfPostStockTransit @DocumentNo#s")
                    cmd.SetParameter("DocumentNo", myStockTransitM_Zalvenix.SONo, True)
                    strSQLCommands.AppendLine(cmd.GenerateScript(False))
                    Dim myCmd2 As SqlCommand = New SqlCommand(strSQLCommands.ToString(), myConnection) With {.CommandType = CommandType.Text, .CommandTimeout = 600, .Transaction = myTransaction}
                    myCmd2.ExecuteNonQuery()
                    myTransaction.Commit()
                    Catch
                        ' SqlTransaction.Connection becomes Nothing once the server has already
                        ' ended the transaction, so Rollback is only attempted while it is still
                        ' open. The rethrow ends DoSyncData, leaving this file unlogged and
                        ' unmoved and the remaining files unread.
                        If myTransaction.Connection IsNot Nothing Then myTransaction.Rollback()
                        Throw
                    Finally
                        myTransaction = Nothing
                    End Try

                    ' A successful file is logged with an empty message and its full text.
                    AddToTaskLog(sItem, lngLine, lngCount, 0, String.Empty, System.IO.File.ReadAllText(sItem))
                    myFile.Dispose()
                    MoveFile(sItem, TaskStatus.Processed)
                End If
            End If
            Finally
                ' Closes the reader on every path out of the loop, including Exit Do and
                ' exceptions. Disposing it a second time is harmless.
                myFile.Dispose()
            End Try
        Next
        Finally
            ' Closes the shared connection even when a save error is rethrown.
            myConnection.Close()
        End Try
        ' Skipped when an exception leaves the method.
        pbarMaster.Position = pbarMaster.Properties.Maximum
    End Sub

    ''' <summary>
    ''' Reads the company's transit location. If several rows come back, the last one is used. With
    ''' no row, or when the query throws, it returns an empty string.
    ''' </summary>
    Private Function GetTransitLocationID() As String
        Dim strResult As String = String.Empty
        Try
            Using daVendor As SqlDataAdapter = New SqlDataAdapter("SELECT AcLocationIDTransit FROM AcCompanySystemSetting WHERE AcCompanyID = @AcCompanyID", myConnection)
                daVendor.SelectCommand.CommandType = CommandType.Text
                daVendor.SelectCommand.Parameters.AddWithValue("@AcCompanyID", AcCompanyID)
                Dim dtVendor As DataTable = New DataTable
                daVendor.Fill(dtVendor)
                For Each dr As DataRow In dtVendor.Rows
                    strResult = dr.Item("AcLocationIDTransit").ToString()
                Next
            End Using
        Catch ex As Exception
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Checks whether a transit header with this document number already exists.
    ''' </summary>
    Private Function IsRecordExist(paramDocNum As String) As Boolean
        ' Starts as True, so only a query that succeeds and returns no rows gives False. Any
        ' exception is swallowed and counts as "exists".
        Dim blnResult As Boolean = True
        Try
            Using daHeader As SqlDataAdapter = New SqlDataAdapter("SELECT 1 AS Result FROM AcStockTransitM WHERE AcStockTransitMID = @AcStockTransitMID", myConnection)
                daHeader.SelectCommand.CommandType = CommandType.Text
                daHeader.SelectCommand.Parameters.AddWithValue("@AcStockTransitMID", paramDocNum)
                Dim dtHeader As DataTable = New DataTable
                daHeader.Fill(dtHeader)
                If dtHeader.Rows.Count = 0 Then
                    blnResult = False
                End If
            End Using
        Catch ex As Exception
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Calls the master procedure with the header values. The user-defined fields are always empty,
    ''' and the task's AcCompanyID is used. The command takes myTransaction, so this must be called
    ''' between BeginTransaction and Commit. Its exceptions reach the caller, which rolls back.
    ''' </summary>
    Private Sub AddToDocumentMaster(paramStockTransitM As AcStockTransitM_ZALVENIX)

        Dim myCmd As SqlCommand = New SqlCommand(strStoreProcName_MasterData, myConnection) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600, .Transaction = myTransaction}

        With paramStockTransitM
            myCmd.Parameters.AddWithValue("DocumentNo", .SONo)
            myCmd.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            myCmd.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            myCmd.Parameters.AddWithValue("DocumentDate", .ShippedDt)
            myCmd.Parameters.AddWithValue("FromLoc", .FromLoc)
            myCmd.Parameters.AddWithValue("ToLoc", .ShipToCode)
            myCmd.Parameters.AddWithValue("TransitLoc", .TransitLoc)
            myCmd.Parameters.AddWithValue("SpecialInstruction", .SpecialInstruction)
            myCmd.Parameters.AddWithValue("UserDef1", String.Empty)
            myCmd.Parameters.AddWithValue("UserDef2", String.Empty)
            myCmd.Parameters.AddWithValue("UserDef3", String.Empty)
            myCmd.Parameters.AddWithValue("UserDef4", String.Empty)
            myCmd.Parameters.AddWithValue("UserDef5", String.Empty)
            myCmd.Parameters.AddWithValue("TotalCost", .TotalCost)
            myCmd.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            myCmd.Parameters.AddWithValue("FileName", .FileName)
            myCmd.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
            myCmd.Parameters.AddWithValue("AcUserID", .UserID)
        End With
        myCmd.ExecuteNonQuery()

    End Sub

End Class

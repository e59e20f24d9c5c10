' Imports supplier goods return note files of order type RTS from the import folder into the
' database, one document per file. DoSyncData reads each *.do file line by line: the first
' non-empty line fills the header object, and every line, including the first, becomes a detail
' insert whose script text is collected in a buffer. Lookups run on the shared connection while
' parsing. Any failed check sets a flag, appends to SyncErrorLog and moves the file with the error
' status. A file that passes is saved in one transaction: AddToDocumentMaster, then the buffered
' detail script, then a posting procedure. It is then logged and moved with the processed status.
Imports System.Data.SqlClient
Imports System.IO

Public Class WMSBCSTaskRun_Import_Supplier_GRTN_Rts
    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Opened afresh for each run in DoSyncData and shared with IsRecordExist, IsSupplierExist and
    ''' AddToDocumentMaster, so those helpers only work while DoSyncData holds it open.
    ''' </summary>
    Dim myConnection As New SqlConnection
    ''' <summary>
    ''' Set only while a file is being saved; AddToDocumentMaster reads it, so it must be called
    ''' after BeginTransaction.
    ''' </summary>
    Dim myTransaction As SqlTransaction
    ''' <summary>
    ''' Default procedure names, passed to GetWMSTaskStoredProcName as fallbacks and overwritten by
    ''' its result on each run.
    ''' </summary>
    Dim strStoreProcName_MasterData As String = "pfWMSBCSImportSupGoodsReturnNoteM"
    Dim strStoreProcName_DetailData As String = "pfWMSBCSImportSupGoodsReturnNoteD"

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub


    Sub New()
        ' The task ID selects this task's entries when the procedure names are looked up in
        ' DoSyncData.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_SUPPLIER_GRTN_RTS
    End Sub

    Protected Overrides Sub DoSyncData()
        Dim strTaskHDR As String
        Dim strTaskDTL As String
        Dim fiMasterFileinfo() As String
        MyBase.DoSyncData()

        ' The Finally at the end closes this connection even when an exception aborts the file
        ' loop.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        strTaskHDR = "MasterData"
        strTaskDTL = "DetailData"
        strStoreProcName_MasterData = GetWMSTaskStoredProcName(Me.AcWMSBCSTaskMID.ToString, strTaskHDR, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(Me.AcWMSBCSTaskMID.ToString, strTaskDTL, strStoreProcName_DetailData)

        ' Only *.do files directly in the import folder are read, and they are handled in the
        ' order returned.
        fiMasterFileinfo = Directory.GetFiles(ImportPath, "*.do", SearchOption.TopDirectoryOnly)

        If fiMasterFileinfo.Length = 0 Then
            ' An empty folder still writes one log entry with zero counts and the import error
            ' message.
            AddToTaskLog(String.Empty, fiMasterFileinfo.Length, 0, 0, Me.Err_Msg_Import, String.Empty)
        End If

        For Each orderFile As String In fiMasterFileinfo
            ' Marks where this file's messages begin in the shared SyncErrorLog, so each log entry
            ' below carries only this file's errors.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length

            Dim IsSQLInjectionFromFile As Boolean = False
            Dim iLine As Integer
            Dim iTotalLine As Integer
            Dim myStringBuilder As New Text.StringBuilder

            Me.SetProgressText($"Import Goods Return Note ...")

            iLine = 0
            ' The whole file is read once just to size the progress bar; the count includes blank
            ' lines.
            iTotalLine = File.ReadAllLines(orderFile).Length
            pbarMaster.Properties.Maximum = iTotalLine
            pbarMaster.Position = 0

            Dim objStreamReader As New StreamReader(orderFile, Text.Encoding.UTF8)
            Dim lineOrderString As String
            ' A value of 1 means the next non-empty line is the header. It also supplies
            ' HostDetailNo when a line leaves that column empty.
            Dim iDtlLineCnt As Integer = 1
            lineOrderString = objStreamReader.ReadLine()

            Dim MyMasterClass As New WMS_AcSupGoodsReturnNoteM

            While Not lineOrderString Is Nothing
                iLine += 1
                Me.SetProgressText($"Import Goods Return Note [{iLine.ToString} / {iTotalLine.ToString}]...")
                pbarMaster.Position += 1
                ' Lets the form repaint and handle input between lines of a long file.
                Application.DoEvents()

                If lineOrderString = String.Empty Then
                    If iDtlLineCnt <> 1 Then
                        iDtlLineCnt += 1
                    End If
                    lineOrderString = objStreamReader.ReadLine()
                    Continue While
                End If

                ' Fields are split on ';' with no quoting. Columns 0 to 20 are indexed below, so a
                ' shorter line rejects the file.
                Dim arrData = lineOrderString.Split(";"c)

                ' A first line whose order type is not RTS stops reading: nothing is saved and the
                ' file stays in the import folder. A later line of another order type rejects the
                ' file.
                If arrData.Length < 2 OrElse arrData(1).ToString().ToUpper() <> "RTS" Then
                    ' The flag is set but the checks still run, so one line can log several errors
                    ' before the file is rejected.
                    If iDtlLineCnt = 1 Then Exit While
                    IsSQLInjectionFromFile = True
                    MyBase.SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine($"Incorrect Order Type: {arrData.ElementAtOrDefault(1)}")
                End If

                If arrData.Length < 21 Then
                    IsSQLInjectionFromFile = True
                    MyBase.SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine($"Incorrect number of fields: {arrData.Length}")
                ElseIf iDtlLineCnt = 1 Then
                    With MyMasterClass
                        .DocumentType = arrData(0).ToString()
                        .OrderType = arrData(1).ToString()
                        .SONo = arrData(2).ToString()
                        .HostHeaderNo = arrData(3).ToString()
                        .WarehouseCode = arrData(4).ToString()
                        .CompanyCode = arrData(5).ToString()

                        ' The stamp must be exactly 14 digits, year through second, with no
                        ' separators. On failure the fixed fallback value is kept only so the
                        ' object stays filled; the file is rejected anyway.
                        If DateTime.TryParseExact(arrData(6).ToString(), "yyyyMMddHHmmss", System.Globalization.CultureInfo.CurrentCulture, Nothing, .ShippedDt) = False Then
                            .ShippedDt = #1/1/1899#
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Date format : {arrData(6).ToString()}")
                        End If

                        .ShipToCode = arrData(7).ToString()
                        .ShipToFullName = arrData(8).ToString()
                        .SpecialInstruction = arrData(9).ToString()
                        .UserDef1 = arrData(10).ToString()
                        .UserDef2 = arrData(11).ToString()
                        .UserDef3 = arrData(12).ToString()
                        .UserDef4 = arrData(13).ToString()
                        .UserDef5 = arrData(14).ToString()

                        ' Starts at zero and grows by one rounded amount per detail line in the
                        ' loop below.
                        .TotalPrice = 0

                        .FileName = Path.GetFileNameWithoutExtension(orderFile)
                        .AcCompanyID = Me.AcCompanyID
                        .UserID = "PROCESS MANAGER"

                        'Check WMS Company code
                        If Me.IsImportFileByWMSCompanyCode = "Y" Then
                            If .CompanyCode <> Me.WMSCompanyCode Then
                                ' A header from another WMS company leaves the loop with no error
                                ' and an empty buffer. Nothing is saved or logged, and the file
                                ' stays where it is.
                                Exit While
                            End If
                        End If

                        'Check Document Number Max Length
                        If .SONo.Length > 20 Then
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                        End If

                        'Check if Document number already inserted
                        If IsRecordExist(.SONo) Then
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Document {.SONo} already exist")
                        End If

                        'Check Warehouse Code
                        If IsWarehouseExist(.WarehouseCode) = False Then
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"WarehouseCode {.WarehouseCode} does not exist")
                        End If

                        'Check Shipp To Code
                        If Me.IsSupplierExist(.ShipToCode) = False Then
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Supplier ID {.ShipToCode} does not exist")
                        End If
                    End With
                End If

                ' Reached for each line, the header line included. It is skipped once any check on
                ' this file has failed.
                If IsSQLInjectionFromFile = False Then
                    Dim MyDetailClass As New WMS_AcSupGoodsReturnNoteD

                    With MyDetailClass
                        ' Lines carry no date of their own in the detail record; they take the
                        ' header's.
                        .ShippedDt = MyMasterClass.ShippedDt
                        ' An empty detail number falls back to the running line counter.
                        ' A non-numeric detail number or quantity rejects the file.
                        Try
                        If arrData(15).ToString() = String.Empty Then
                            ' Example: the third stored line with column 15 empty gets
                            ' HostDetailNo 3.
                            .HostDetailNo = iDtlLineCnt
                        Else
                            .HostDetailNo = CInt(arrData(15).ToString())
                        End If

                        .SKU = arrData(16).ToString()
                        .Fullname = arrData(17).ToString()
                        .ShippedQty = Convert.ToDecimal(arrData(18).ToString())
                        Catch ex As Exception
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect line format: {ex.Message}")
                        End Try
                        .UOM = arrData(19).ToString()
                        .Remark = arrData(20).ToString()

                        .AcCompanyID = Me.AcCompanyID
                        .UserID = "PROCESS MANAGER"

                        ' Each line must repeat the header's document type, number, host header
                        ' number, warehouse, company and ship-to code. Any mismatch rejects the
                        ' whole file. On the header line these compare the line with itself, so
                        ' they always match.
                        If arrData(0).ToString() = MyMasterClass.DocumentType Then
                            .DocumentType = MyMasterClass.DocumentType
                        Else
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Document Type: {arrData(0).ToString()}")
                        End If

                        If arrData(2).ToString() = MyMasterClass.SONo Then
                            .SONo = MyMasterClass.SONo
                        Else
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Document No: {arrData(2).ToString()}")
                        End If

                        If arrData(3).ToString() = MyMasterClass.HostHeaderNo Then
                            .HostHeaderNo = MyMasterClass.HostHeaderNo
                        Else
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect HostHeaderNo: {arrData(3).ToString()}")
                        End If

                        If arrData(4).ToString() = MyMasterClass.WarehouseCode Then
                            .WarehouseCode = MyMasterClass.WarehouseCode
                        Else
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Warehouse Code: {arrData(4).ToString()}")
                        End If

                        If arrData(5).ToString() = MyMasterClass.CompanyCode Then
                            .CompanyCode = MyMasterClass.CompanyCode
                        Else
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Company Code: {arrData(5).ToString()}")
                        End If

                        If arrData(7).ToString() = MyMasterClass.ShipToCode Then
                            .ShipToCode = MyMasterClass.ShipToCode
                            .ShipToFullName = MyMasterClass.ShipToFullName
                        Else
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Ship To Code: {arrData(7).ToString()}")
                        End If

                        ' The stock lookup uses the SKU and UOM pair, so a known SKU with an
                        ' unknown unit also fails.
                        If Me.IsStockExist(.SKU, .UOM) = False Then
                            IsSQLInjectionFromFile = True
                            MyBase.SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Stock ID {.SKU} not found")
                        End If
                    End With

                    ' Line value is stock cost times shipped quantity, rounded, then summed into
                    ' the header. Example: cost 2.5 and quantity 4 add the rounded value of 10.
                    MyMasterClass.TotalPrice += DoRoundOffPrice(GetStockCost(MyDetailClass.SKU, MyDetailClass.UOM) * MyDetailClass.ShippedQty)


                    If IsSQLInjectionFromFile = False Then

                        ' Not executed here. Only its script text is built and buffered, so no
                        ' detail row is written unless the whole file passes and the save below
                        ' runs.
                        Dim cmSampleData As New SymeTra($"EXEC [{strStoreProcName_DetailData}] @SONo#s, @WarehouseCode#s, @CompanyCode#s, @HostDetailNo#n, @SKU#s, @Fullname#s, @ShippedQty#n, @UOM#s, @AcCompanyID#s, @AcUserID#s")
                        With MyDetailClass
                            cmSampleData.SetParameter("SONo", .SONo, True)
                            cmSampleData.SetParameter("WarehouseCode", .WarehouseCode, True)
                            cmSampleData.SetParameter("CompanyCode", .CompanyCode, True)
                            cmSampleData.SetParameter("HostDetailNo", .HostDetailNo)
                            cmSampleData.SetParameter("SKU", .SKU, True)
                            cmSampleData.SetParameter("Fullname", .Fullname, True)
                            cmSampleData.SetParameter("ShippedQty", .ShippedQty)
                            cmSampleData.SetParameter("UOM", .UOM, True)
                            cmSampleData.SetParameter("AcCompanyID", .AcCompanyID, True)
                            cmSampleData.SetParameter("AcUserID", .UserID, True)
                        End With

                        myStringBuilder.AppendLine(cmSampleData.GenerateScript(False))
                        ' The counter advances only for stored lines, so it tracks the next
                        ' default detail number.
                        iDtlLineCnt += 1
                        lineOrderString = objStreamReader.ReadLine()
                        Continue While
                    Else
                        ' The buffered scripts are discarded so nothing from the rejected file is
                        ' executed.
                        myStringBuilder.Clear()
                        AddToTaskLog(orderFile, iTotalLine, iLine, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), lineOrderString), File.ReadAllText(orderFile))

                        ' The reader must be closed before MoveFile, since it still holds the file
                        ' open.
                        objStreamReader.Dispose()
                        MoveFile(orderFile, TaskStatus.Err)
                        Exit While
                    End If
                Else
                    ' Reached when a check failed before the detail record was built, such as a
                    ' bad field count, order type, date or header lookup.
                    AddToTaskLog(orderFile, iTotalLine, iLine, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), lineOrderString), File.ReadAllText(orderFile))
                    objStreamReader.Dispose()
                    MoveFile(orderFile, TaskStatus.Err)
                    Exit While
                End If
            End While
            ' Closes the reader after a normal end of file or an early exit; it may already be
            ' disposed by the error paths above.
            objStreamReader.Dispose()

            If IsSQLInjectionFromFile = False Then
                ' An empty buffer means no line was stored, for example a non-RTS first line or a
                ' company code mismatch, so nothing is saved.
                If myStringBuilder.Length > 0 Then
                    Me.SetProgressText($"Saving Document {MyMasterClass.SONo} ...")
                    Application.DoEvents()


                    ' The order is: header insert, then the detail script, then the posting
                    ' procedure. One transaction spans them, so an exception partway rolls the
                    ' earlier steps back and leaves the file unmoved.
                    myTransaction = myConnection.BeginTransaction()
                    Try
                    AddToDocumentMaster(MyMasterClass)

                    ' The buffered scripts for every detail line run as one batch on the same
                    ' transaction, with a 600-second timeout.
                    Dim cmExecSampleData As New SqlCommand(myStringBuilder.ToString(), myConnection, myTransaction) With {.CommandType = CommandType.Text, .CommandTimeout = 600}
                    cmExecSampleData.ExecuteNonQuery()

                    Dim sqlExec As New Text.StringBuilder
                    Dim cm As New SymeTra("EXEC dbo.pfPostSupGoodsReturnNote @DocumentNo#s")
                    cm.SetParameter("DocumentNo", MyMasterClass.SONo, True)
                    sqlExec.AppendLine(cm.GenerateScript(False))

                    Dim myExecuteSQL As New SqlCommand(sqlExec.ToString, myConnection, myTransaction) With {.CommandType = CommandType.Text, .CommandTimeout = 600}
                    myExecuteSQL.ExecuteNonQuery()
                    myTransaction.Commit()
                    Catch
                        ' A transaction that has already committed or rolled back has no
                        ' connection, so Rollback is called only while it is still pending.
                        If myTransaction.Connection IsNot Nothing Then
                            myTransaction.Rollback()
                        End If
                        ' Rethrowing ends the whole run: later files are not processed, and this
                        ' file is neither logged nor moved.
                        Throw
                    Finally
                        ' Cleared so the lookups for the next file run without a transaction, as
                        ' they were built to.
                        myTransaction = Nothing
                    End Try


                    ' Logged with zero errors and the file's full text before it is moved with the
                    ' processed status.
                    AddToTaskLog(orderFile, iTotalLine, iLine, 0, String.Empty, File.ReadAllText(orderFile))
                    objStreamReader.Dispose()
                    MoveFile(orderFile, TaskStatus.Processed)
                End If
            End If
        Next

        Finally
            myConnection.Close()
        End Try

        ' Fills the bar on every exit path that returns normally, including an empty folder.
        pbarMaster.Position = pbarMaster.Properties.Maximum
    End Sub

    Private Function IsRecordExist(paramDocNum As String) As Boolean
        ' Starts True and is cleared only after a query that succeeds and returns no rows. Any
        ' exception is swallowed and leaves it True.
        Dim IsExist As Boolean = True
        Try
            ' Runs without the transaction, so it must not be called between BeginTransaction and
            ' Commit.
            Using da As New SqlDataAdapter("SELECT 1 AS Result FROM AcSupGoodsReturnNoteM WHERE AcSupGoodsReturnNoteMID = @DocumentNo", myConnection)
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.Parameters.AddWithValue("@DocumentNo", paramDocNum)
                ' Create a datatable and fill it
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count = 0 Then IsExist = False
            End Using
        Catch ex As Exception
        End Try
        Return IsExist
    End Function

    Private Function IsSupplierExist(paramSupplierID As String) As Boolean
        ' Starts True, so a failed lookup counts as an existing supplier; only an empty result set
        ' makes it False.
        Dim IsExist As Boolean = True
        Try
            Using da As New SqlDataAdapter("SELECT 1 AS Result FROM AcSupplier WHERE AcSupplierID = @AcSupplierID", myConnection)
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.Parameters.AddWithValue("@AcSupplierID", paramSupplierID)
                ' Create a datatable and fill it
                Dim dt As New DataTable
                da.Fill(dt)
                If dt.Rows.Count = 0 Then IsExist = False
            End Using
        Catch ex As Exception
        End Try
        Return IsExist
    End Function

#Region "AddToDocumentMaster"
    ''' <summary>
    ''' Inserts the header through the stored procedure named by strStoreProcName_MasterData. It
    ''' runs on the open transaction and must come before the detail script, so a later failure
    ''' rolls this row back too.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramSupGRTN As WMS_AcSupGoodsReturnNoteM)

        Dim myExecuteSQL As New SqlCommand(strStoreProcName_MasterData, myConnection, myTransaction) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}

        With paramSupGRTN
            myExecuteSQL.Parameters.AddWithValue("SONo", .SONo)
            myExecuteSQL.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
            myExecuteSQL.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            myExecuteSQL.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            myExecuteSQL.Parameters.AddWithValue("ShippedDt", .ShippedDt)
            myExecuteSQL.Parameters.AddWithValue("ShipToCode", .ShipToCode)
            myExecuteSQL.Parameters.AddWithValue("SpecialInstruction", .SpecialInstruction)
            myExecuteSQL.Parameters.AddWithValue("UserDef1", .UserDef1)
            myExecuteSQL.Parameters.AddWithValue("UserDef2", .UserDef2)
            myExecuteSQL.Parameters.AddWithValue("UserDef3", .UserDef3)
            myExecuteSQL.Parameters.AddWithValue("UserDef4", .UserDef4)
            myExecuteSQL.Parameters.AddWithValue("UserDef5", .UserDef5)
            ' The total built up from the detail lines while parsing, already rounded line by
            ' line.
            myExecuteSQL.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            myExecuteSQL.Parameters.AddWithValue("FileName", .FileName)
            myExecuteSQL.Parameters.AddWithValue("AcCompanyID", .AcCompanyID)
            myExecuteSQL.Parameters.AddWithValue("AcUserID", .UserID)
        End With
        myExecuteSQL.ExecuteNonQuery()

    End Sub

#End Region

End Class

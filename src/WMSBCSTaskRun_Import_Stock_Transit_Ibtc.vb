' Imports semicolon-delimited stock transit files with the .ibtc extension from the import folder
' into the database, one document per file. DoSyncData reads each file line by line. The first
' data line carries the header fields as well as its own item. Each later line carries another
' item and must repeat the header's document type, number, host header number and company code.
' Header checks run queries over the connection opened for the run, and item lines become stored
' procedure calls collected in a script. Only when every line passes is the header written, the
' batch run and the document posted; otherwise the file's errors are logged and the file is moved
' with the error status.
Option Explicit On

Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

Public Class WMSBCSTaskRun_Import_Stock_Transit_Ibtc

    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Sent as the TransitType argument of every detail procedure call.
    ''' </summary>
    Private Const TransitType As String = "IBTC"

    ''' <summary>
    ''' Replaced by an opened connection at the start of DoSyncData and closed at its end.
    ''' GetTransitLocationID, IsRecordExist and AddToDocumentMaster all run on it, so they work only
    ''' while a run is in progress.
    ''' </summary>
    Private myConnection As SqlConnection = New SqlConnection

    ''' <summary>
    ''' Default procedure names. DoSyncData passes each one to GetWMSTaskStoredProcName and stores
    ''' what comes back, so the rest of the run uses the returned names.
    ''' </summary>
    Private strStoreProcName_MasterData As String = "pfWMSBCSImportStockTransitM"
    Private strStoreProcName_DetailData As String = "pfWMSBCSImportStockTransitD"

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As WMSBCSTaskBase.SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        ' Identifies this task to the base class; its text is also the key for the procedure name
        ' lookups in DoSyncData.
        AcWMSBCSTaskMID = WMSBCSTaskBase.WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSIT_IBTC

    End Sub

    Protected Overrides Sub DoSyncData()

        MyBase.DoSyncData()

        ' A new connection is opened for each run. The Finally at the end closes it even when a
        ' database command throws, and such an exception also stops the remaining files from being
        ' processed.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        'Get corresponding StoredProcName for specific CompanyID
        Dim MasterDataSPType As String = "MasterData"
        Dim DetailDataSPType As String = "DetailData"

        strStoreProcName_MasterData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, MasterDataSPType, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, DetailDataSPType, strStoreProcName_DetailData)

        'Get File(s)
        Dim AllFiles As String() = Directory.GetFiles(ImportPath, "*.ibtc", SearchOption.TopDirectoryOnly)

        ' With no files found, one task log entry records zero lines and the Err_Msg_Import
        ' message.
        If AllFiles.Length = 0 Then
            AddToTaskLog(String.Empty, AllFiles.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If

        For Each objFoundFile In AllFiles
            ' Marks where this file's errors begin in the shared SyncErrorLog, so a failed file's
            ' task log entry receives only the text appended after this point.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length

            'Declare & Initialize variable
            Dim blnError As Boolean = False
            Dim sbScript As StringBuilder = New StringBuilder

            Dim RowIndex As Integer = 0
            Dim RecordID As Integer = 1
            Dim NoOfRowIndex As Integer = 0

            'Get Total no of line for Progress Bar
            SetProgressText("Import Stock Transit...")
            ' Counts every line, blank ones included; RowIndex also counts blanks, so the bar
            ' reaches its maximum on the last line. A three-line file shows [1 / 3], [2 / 3] and
            ' [3 / 3].
            NoOfRowIndex = File.ReadAllLines(objFoundFile).Length
            pbarMaster.Properties.Maximum = NoOfRowIndex
            pbarMaster.Position = 0

            Dim fileReader As System.IO.StreamReader = New System.IO.StreamReader(objFoundFile, System.Text.Encoding.UTF8)
            Dim strRowString As String
            ' Stays 1 until the header line has been accepted and is advanced after each saved
            ' item line, so any other value means the line is an item line.
            Dim RowDetailIndex As Integer = 1

            'Read 1st row
            strRowString = fileReader.ReadLine()

            Dim objStockTransitM_IBTC As AcStockTransitM_IBTC = New AcStockTransitM_IBTC

            Try
            Do While Not strRowString Is Nothing

                'Increase record count, to display on screen --> reading record [xx / xx] ...
                RowIndex += 1

                SetProgressText(String.Format("Import Stock Transit [{0} / {1}]...", RowIndex.ToString, NoOfRowIndex.ToString))

                pbarMaster.Position += 1
                ' Processes pending window messages so the progress text and bar repaint while the
                ' loop runs.
                Application.DoEvents()

                'If meet blank line, skip it, read the next line
                If strRowString = String.Empty Then

                    ' A blank line before the first data line leaves the index at 1, so the next
                    ' non-blank line is still read as the header.
                    If RowDetailIndex <> 1 Then     'Just in case the 1st line of the text file is blank
                        RowDetailIndex += 1
                    End If

                    strRowString = fileReader.ReadLine
                    Continue Do
                End If

                'Splitting the file by delimiter ";"
                Dim aryDataLine As String() = strRowString.Split(New Char() {CChar(";")})

                ' The first field is compared case-insensitively. A first line whose first field
                ' is not TRANSIT ends reading of this file with nothing saved. A later one fails
                ' the file and is logged below.
                If Not aryDataLine(0).ToString.ToUpper = "TRANSIT" Then
                    If RowDetailIndex = 1 Then Exit Do
                    blnError = True
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", aryDataLine(0).ToString))
                End If

                ' A detail line with fewer than 14 fields, or a first line with fewer than 19, fails
                ' the file and is logged below.
                If aryDataLine.Length < If(RowDetailIndex = 1, 19, 14) Then
                    ' Splitting a line such as a;b gives 2 fields, and a trailing semicolon adds
                    ' one empty field to the count.
                    blnError = True
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(String.Format("Incorrect number of fields: {0}", aryDataLine.Length))
                End If

                'Saving the data into object

                If RowDetailIndex = 1 AndAlso Not blnError Then

                    ' Fields are read by position: 0 to 8 are header fields, 9 to 13 are detail
                    ' fields, and 14 to 18 are user-defined fields.
                    With objStockTransitM_IBTC

                        ' The header object is filled only from the first data line. Later lines
                        ' reuse it for the comparisons and totals below.
                        .DocumentType = aryDataLine(0).ToString
                        .OrderType = aryDataLine(1).ToString
                        .ReceiptNo = aryDataLine(2).ToString        'GRN No
                        .HostHeaderNo = aryDataLine(3).ToString
                        .CompanyCode = aryDataLine(4).ToString
                        ' The text must be 14 digits, from year down to seconds. On failure a
                        ' fixed placeholder value is stored so the field is set, and the error
                        ' fails the file.
                        If Date.TryParseExact(aryDataLine(5).ToString, "yyyyMMddHHmmss", System.Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, .GRNConfirmDt) = False Then

                            .GRNConfirmDt = New Date(1899, 1, 1)

                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("{0} : {1}", "Incorrect Date format", aryDataLine(5).ToString))

                        End If
                        .VendorCode = aryDataLine(6).ToString
                        .ToLoc = aryDataLine(7).ToString
                        ' Taken from the company settings rather than from the file, through one
                        ' query per file.
                        .TransitLoc = Me.GetTransitLocationID()
                        .SpecialInstruction = aryDataLine(8).ToString
                        .UserDef1 = aryDataLine(14).ToString
                        .UserDef2 = aryDataLine(15).ToString
                        .UserDef3 = aryDataLine(16).ToString
                        .UserDef4 = aryDataLine(17).ToString
                        .UserDef5 = aryDataLine(18).ToString
                        .TotalCost = 0.0
                        .TotalPrice = 0.0
                        .FileName = System.IO.Path.GetFileNameWithoutExtension(objFoundFile)
                        .UserID = "PROCESS MANAGER"

                        ' When filtering by company is on, a header for another company ends the
                        ' loop with no error and an empty script, so the file is neither saved nor
                        ' moved.
                        If IsImportFileByWMSCompanyCode = "Y" Then
                            If .CompanyCode <> WMSCompanyCode Then
                                Exit Do
                            End If
                        End If

                        'Validate Length
                        If .ReceiptNo.Length > 20 Then

                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")

                        End If

                        'Validate Data
                        If IsRecordExist(.ReceiptNo) Then                                   'Check Document No. exists or not
                            ' IsRecordExist reports true when its query fails, so a database error
                            ' here also fails the file.
                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Document {0} already exist", .ReceiptNo))
                        End If

                        'Validate VendorCode as WarehouseCode exist or not
                        If Not IsWarehouseExist(.VendorCode) Then
                            ' The source code from field 6 must pass both this warehouse check and
                            ' the location check below.
                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("VendorCode {0} does not exist in WMS Location", .VendorCode))
                        End If

                        'Validate FromLoc(VendorCode) exist or not
                        If Not IsLocationExist(.VendorCode) Then
                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Ship From Location {0} does not exist", .VendorCode))
                        End If

                        'Validate ToLoc exist or not
                        If Not IsLocationExist(.ToLoc) Then
                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Ship To Location {0} does not exist", .ToLoc))
                        End If

                        'Validate TransitLoc exist or not
                        If Not IsLocationExist(.TransitLoc) Then
                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Transit Location {0} does not exist", .TransitLoc))
                        End If

                    End With

                End If

                'Prepare script
                If Not blnError Then

                    'Validate detail line if got any error
                    Dim objStockTransitD_IBTC As AcStockTransitD_IBTC = New AcStockTransitD_IBTC
                    ' Quantity goes through Convert.ToDecimal. HostDetailNo is an Integer, so the
                    ' text in field 9 is converted when it is assigned. A non-numeric value in
                    ' either fails the file.
                    With objStockTransitD_IBTC

                        ' Every data line, the header line included, also produces one detail
                        ' record; the date is copied from the header.
                        .GRNConfirmDt = objStockTransitM_IBTC.GRNConfirmDt

                        Try
                        'Seqno
                        .HostDetailNo = aryDataLine(9).ToString
                        'SKU
                        .SKU = aryDataLine(10).ToString
                        'Description
                        .Fullname = aryDataLine(11).ToString
                        'Quantity
                        .ReceivedQty = Convert.ToDecimal(aryDataLine(12).ToString)
                        Catch ex As Exception
                            ' A conversion failure ends the file at once, with the same logging
                            ' and move as the validation failures below.
                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect line format: {0}", ex.Message))
                            sbScript.Clear()
                            AddToTaskLog(objFoundFile, NoOfRowIndex, RowIndex, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strRowString), File.ReadAllText(objFoundFile))
                            fileReader.Dispose()
                            MoveFile(objFoundFile, TaskStatus.Err)
                            Exit Do
                        End Try
                        'UOM
                        .UOM = aryDataLine(13).ToString
                        'Company ID
                        .AcCompanyID = AcCompanyID

                        .UserID = "PROCESS MANAGER"

                        ' The match is exact. A later line reading transit in lower case passes
                        ' the earlier upper-case check but fails here when the header used upper
                        ' case.
                        If aryDataLine(0).ToString = objStockTransitM_IBTC.DocumentType Then
                            .DocumentType = objStockTransitM_IBTC.DocumentType
                        Else
                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", aryDataLine(0).ToString))
                        End If

                        'GRNNo
                        If aryDataLine(2).ToString = objStockTransitM_IBTC.ReceiptNo Then
                            .ReceiptNo = objStockTransitM_IBTC.ReceiptNo
                        Else
                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Document No: {0}", aryDataLine(2).ToString))
                        End If

                        'Host Header No
                        If aryDataLine(3).ToString = objStockTransitM_IBTC.HostHeaderNo Then
                            .HostHeaderNo = objStockTransitM_IBTC.HostHeaderNo
                        Else
                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect HostHeaderNo: {0}", aryDataLine(3).ToString))
                        End If

                        'Company Code
                        If aryDataLine(4).ToString = objStockTransitM_IBTC.CompanyCode Then
                            .CompanyCode = objStockTransitM_IBTC.CompanyCode
                        Else
                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Incorrect Company Code: {0}", aryDataLine(4).ToString))
                        End If

                        ' Checked by SKU and unit together, so a known SKU with a unit it lacks
                        ' still fails the file.
                        If Not IsStockExist(.SKU, .UOM) Then
                            blnError = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine(String.Format("Stock ID {0} not found", .SKU))
                        End If

                        'Calculate Total Cost , Total Price

                        objStockTransitM_IBTC.TotalCost = objStockTransitM_IBTC.TotalCost + DoRoundOffPrice(GetStockCost(.SKU, .UOM) * .ReceivedQty)
                        ' Each line's cost and price are multiplied by its quantity and rounded by
                        ' DoRoundOffPrice before being added. A cost of 2.5 with quantity 4 adds
                        ' DoRoundOffPrice(10) to TotalCost, and the header carries both sums into
                        ' AddToDocumentMaster.
                        objStockTransitM_IBTC.TotalPrice = objStockTransitM_IBTC.TotalPrice + DoRoundOffPrice(GetItemPrice(.SKU, .UOM) * .ReceivedQty)

                    End With

                    If Not blnError Then
                        ' Builds one EXEC statement with the values placed in it by SymeTra;
                        ' ItemNo and HostDetailNo both receive the line's HostDetailNo.
                        Dim myCommand As SymeTra = New SymeTra(String.Format("EXEC [{0}] @TransitType#s, @DocumentNo#s, @HostHeaderNo#s, @CompanyCode#s, @ItemNo#n, @HostDetailNo#n, @SKU#s, @Fullname#s, @ItemQuantity#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData))

                        With objStockTransitD_IBTC

                            myCommand.SetParameter("TransitType", TransitType, True)
                            myCommand.SetParameter("DocumentNo", .ReceiptNo, True)
                            myCommand.SetParameter("HostHeaderNo", .HostHeaderNo, True)
                            myCommand.SetParameter("CompanyCode", .CompanyCode, True)
                            myCommand.SetParameter("ItemNo", .HostDetailNo)
                            myCommand.SetParameter("HostDetailNo", .HostDetailNo)
                            myCommand.SetParameter("SKU", .SKU, True)
                            myCommand.SetParameter("Fullname", .Fullname, True)
                            myCommand.SetParameter("ItemQuantity", .ReceivedQty)
                            myCommand.SetParameter("UOM", .UOM, True)
                            myCommand.SetParameter("AcCompanyID", .AcCompanyID, True)
                            myCommand.SetParameter("AcUserID", .UserID, True)

                        End With

                        ' Statements are only collected here. Nothing reaches the database until
                        ' every line of the file has passed.
                        sbScript.AppendLine(myCommand.GenerateScript(False))

                        RecordID += 1
                        ' Moving past 1 makes later lines skip the header block and be checked
                        ' against it instead.
                        RowDetailIndex += 1

                        'Read next line
                        strRowString = fileReader.ReadLine()

                        Continue Do

                    Else
                        'Insert Error Log & Output text into Task Log
                        sbScript.Clear()

                        ' Logs only this file's part of SyncErrorLog, together with the failing
                        ' line and the whole file text.
                        AddToTaskLog(objFoundFile, NoOfRowIndex, RowIndex, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strRowString), File.ReadAllText(objFoundFile))

                        ' The reader is released before MoveFile, so the file is no longer held
                        ' open when it is moved.
                        fileReader.Dispose()

                        'Move Error File
                        MoveFile(objFoundFile, TaskStatus.Err)

                        Exit Do

                    End If

                Else
                    'Insert Error Log & Output text into Task Log
                    AddToTaskLog(objFoundFile, NoOfRowIndex, RowIndex, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strRowString), File.ReadAllText(objFoundFile))

                    ' Reached for any failure on the header line, and for document-type or
                    ' field-count failures on later lines. blnError stays true, so the save step
                    ' after the loop is skipped.
                    fileReader.Dispose()

                    'Move Error File
                    MoveFile(objFoundFile, TaskStatus.Err)

                    Exit Do

                End If


            Loop
            Finally
                ' Runs on every exit from the loop, including exceptions thrown by the validation
                ' queries, so the reader is closed whichever path was taken.
                fileReader.Dispose()
            End Try

            ' No error with an empty script means the loop ended early on the header's document
            ' type or company check; such a file stays where it is and is read again on the next
            ' run.
            If Not blnError Then
                If sbScript.Length > 0 Then
                    ' The header is written first, then the item batch as one text command, then
                    ' the posting procedure. These run separately with no enclosing transaction,
                    ' so an exception in a later step leaves earlier writes in place and
                    ' propagates out of DoSyncData.
                    SetProgressText(String.Format("Saving Document {0} ...", objStockTransitM_IBTC.ReceiptNo))
                    Application.DoEvents()

                    'Perform Insert / Update
                    AddToDocumentMaster(objStockTransitM_IBTC)
                    Dim myCommand As SqlCommand = New SqlCommand(sbScript.ToString, myConnection)
                    myCommand.CommandType = CommandType.Text
                    myCommand.CommandTimeout = 600
                    myCommand.ExecuteNonQuery()


                    'Post Document
                    Dim sbScript_PostDoc As StringBuilder = New StringBuilder
                    ' Posting runs only after the header and every item have been written.
                    Dim myCmd_PostDoc As SymeTra = New SymeTra("EXEC dbo.pfPostStockTransit @DocumentNo#s")

                    myCmd_PostDoc.SetParameter("DocumentNo", objStockTransitM_IBTC.ReceiptNo, True)

                    sbScript_PostDoc.AppendLine(myCmd_PostDoc.GenerateScript(False))

                    Dim myCommand_PostDoc As SqlCommand = New SqlCommand(sbScript_PostDoc.ToString, myConnection)
                    myCommand_PostDoc.CommandType = CommandType.Text
                    myCommand_PostDoc.CommandTimeout = 600
                    myCommand_PostDoc.ExecuteNonQuery()

                    'Insert Log
                    AddToTaskLog(objFoundFile, NoOfRowIndex, RowIndex, 0, String.Empty, File.ReadAllText(objFoundFile))

                    ' The file is moved with the processed status only after posting has
                    ' completed.
                    fileReader.Dispose()

                    'Move Processed File
                    MoveFile(objFoundFile, TaskStatus.Processed)

                End If
            End If

        Next

        Finally
            myConnection.Close()
        End Try

        'Display progress bar's status to 100%
        pbarMaster.Position = pbarMaster.Properties.Maximum

    End Sub

    ''' <summary>
    ''' Reads the transit location set for the task's company. With several rows the last one wins;
    ''' with no rows, or when the query throws, an empty string is returned because the exception is
    ''' swallowed.
    ''' </summary>
    Private Function GetTransitLocationID() As String

        Dim strLocationID As String = String.Empty
        Try
            Using adapterStockTransit As New SqlDataAdapter("SELECT AcLocationIDTransit FROM AcCompanySystemSetting WHERE AcCompanyID = @AcCompanyID", myConnection)

                adapterStockTransit.SelectCommand.CommandType = CommandType.Text

                adapterStockTransit.SelectCommand.Parameters.AddWithValue("@AcCompanyID", Me.AcCompanyID)

                Dim dtStockTransit As New DataTable
                adapterStockTransit.Fill(dtStockTransit)
                For Each row As DataRow In dtStockTransit.Rows
                    strLocationID = row.Item("AcLocationIDTransit").ToString

                Next
            End Using

        Catch ex As Exception

        End Try
        Return strLocationID

    End Function

    ''' <summary>
    ''' Starts from true and turns false only when the query runs and returns no rows, so any
    ''' exception makes the document count as already existing. The document number is matched
    ''' against AcStockTransitMID.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String) As Boolean

        'Declare & initialize variable
        Dim blnFound As Boolean = True

        Try
            Using adapterDocNum As New SqlDataAdapter("SELECT 1 AS Result FROM AcStockTransitM WHERE AcStockTransitMID = @AcStockTransitMID", myConnection)

                adapterDocNum.SelectCommand.CommandType = CommandType.Text
                adapterDocNum.SelectCommand.Parameters.AddWithValue("@AcStockTransitMID", paramDocNum)

                Dim dtDocNum As New DataTable
                adapterDocNum.Fill(dtDocNum)

                If dtDocNum.Rows.Count = 0 Then
                    blnFound = False
                End If

            End Using

        Catch ex As Exception

        End Try

        Return blnFound

    End Function

    ''' <summary>
    ''' Calls the master-data procedure with the header fields. WarehouseCode is always empty, and
    ''' AcCompanyID comes from the task rather than from the header object. It runs on the run's
    ''' connection before the detail batch.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramStockTransitM As AcStockTransitM_IBTC)

        'Define insert command
        Dim myCommand As SqlCommand = New SqlCommand(strStoreProcName_MasterData, myConnection)
        myCommand.CommandType = CommandType.StoredProcedure
        myCommand.CommandTimeout = 600

        With paramStockTransitM
            myCommand.Parameters.AddWithValue("DocumentNo", .ReceiptNo)
            myCommand.Parameters.AddWithValue("WarehouseCode", String.Empty)            'Hard Code as Empty String
            myCommand.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            myCommand.Parameters.AddWithValue("DocumentDate", .GRNConfirmDt)
            myCommand.Parameters.AddWithValue("FromLoc", .VendorCode)
            myCommand.Parameters.AddWithValue("ToLoc", .ToLoc)
            myCommand.Parameters.AddWithValue("TransitLoc", .TransitLoc)
            myCommand.Parameters.AddWithValue("SpecialInstruction", .SpecialInstruction)
            myCommand.Parameters.AddWithValue("UserDef1", .UserDef1)
            myCommand.Parameters.AddWithValue("UserDef2", .UserDef2)
            myCommand.Parameters.AddWithValue("UserDef3", .UserDef3)
            myCommand.Parameters.AddWithValue("UserDef4", .UserDef4)
            myCommand.Parameters.AddWithValue("UserDef5", .UserDef5)
            myCommand.Parameters.AddWithValue("TotalCost", .TotalCost)
            myCommand.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            myCommand.Parameters.AddWithValue("FileName", .FileName)
            myCommand.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
            myCommand.Parameters.AddWithValue("AcUserID", .UserID)

        End With

        myCommand.ExecuteNonQuery()
    End Sub

End Class

''' <summary>
''' Header of one transit document, filled from the first data line and then used to check and total
''' the item lines.
''' </summary>
Public Class AcStockTransitM_IBTC

    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property ReceiptNo As String
    Public Property HostHeaderNo As String
    Public Property CompanyCode As String
    Public Property GRNConfirmDt As Date
    Public Property VendorCode As String
    Public Property ToLoc As String
    Public Property TransitLoc As String
    Public Property SpecialInstruction As String
    Public Property UserDef1 As String
    Public Property UserDef2 As String
    Public Property UserDef3 As String
    Public Property UserDef4 As String
    Public Property UserDef5 As String
    ''' <summary>
    ''' Start at zero for each file and grow by each item line's rounded cost and price.
    ''' </summary>
    Public Property TotalCost As Decimal
    Public Property TotalPrice As Decimal
    Public Property FileName As String
    Public Property AcCompanyID As String
    Public Property UserID As String

End Class

''' <summary>
''' One item line of a document. Header fields are copied in from AcStockTransitM_IBTC only after
''' they match the line.
''' </summary>
Public Class AcStockTransitD_IBTC


    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property ReceiptNo As String
    Public Property HostHeaderNo As String
    Public Property CompanyCode As String
    Public Property GRNConfirmDt As Date
    Public Property HostDetailNo As Integer
    Public Property SKU As String
    Public Property Fullname As String
    Public Property ReceivedQty As Decimal
    Public Property UOM As String
    Public Property AcCompanyID As String
    Public Property UserID As String

End Class

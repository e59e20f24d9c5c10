Imports System.Collections.Generic
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq

''' <summary>
''' The WMS-BCS file interface, the Norneno franchisor CSVs, RFID Antz, the ALROVIK POS upload,
''' the MyWave Power BI push, the BI ETL projects and the image server download, each run through
''' the task manager or run class its DoProcess uses, against a scripted database and a local web
''' or FTP server.
''' </summary>
Public Class WmsAndPartnerJobTests

    ''' <summary>
    ''' Each test gets a manager on its own scripted database. SyncErrorLog starts empty and is
    ''' shared by every task run on this manager, so later checks also see the text of earlier runs.
    ''' </summary>
    Private Shared Function NewManager(paramDb As ScriptedDatabase) As WMSBCSTaskManager
        Return New WMSBCSTaskManager(JobTestData.NewConnection(paramDb)) With {
            .AcCompanyID = "C1", .AcWMSBCSProjectMID = "P1", .SyncBy = "PROCESS MANAGER",
            .SyncErrorLog = New StringBuilder, .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl}
    End Function

    <Fact>
    Public Sub WmsStockExport_CutsFilesWhereTheStockChanges_AndSkipsAMissingExportFolder()
        Using myDb As New ScriptedDatabase()
            ' 1500 rows, three per stock item.
            Dim dtRows As DataTable = JobTestData.NewTable("OutputRow,AcStockID")
            For intRow As Integer = 0 To 1499
                ' Row n belongs to item S(n \ 3), so rows 999, 1000 and 1001 all belong to S333.
                ' The row number ends each output line, so the last line of each file shows where
                ' the cut fell.
                dtRows.Rows.Add(String.Format("STK|S{0}|{1}", intRow \ 3, intRow), "S" & (intRow \ 3))
            Next
            ' All 1500 rows come back from one select; the task splits them into files itself.
            myDb.Answer("pfSyncWMSBCSAcStockCompanySelect", dtRows)
            ' The task row gives the file-name pattern. The Like patterns below expect six digits
            ' in place of {HHmmss} and a four-digit batch number before _STK.
            myDb.Answer("FROM AcWMSBCSTaskM", JobTestData.NewTable("FileFormatFileName,DateTimeFormat", {"{HHmmss}_STK.txt", "HHmmss"}))
            Dim strExport As String = JobTestData.NewFolder()
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ExportPath = strExport

            Assert.True(myManager.DoTask_EXP_STOCK())

            ' The first batch runs past 1000 rows to the end of item S333, the rest goes to batch 2.
            Dim strFiles As String() = Directory.GetFiles(strExport)
            ' A cut at exactly 1000 rows would split S333 across two files. The cut is expected
            ' after S333's last row instead, giving 1002 lines and then 498, which add up to 1500.
            Assert.Equal(2, strFiles.Length)
            ' In a Like pattern each # matches one digit, so the name must start with six digits.
            Dim strFirst As String() = File.ReadAllLines(strFiles.Single(Function(f) Path.GetFileName(f) Like "######_0001_STK.txt"))
            Assert.Equal(1002, strFirst.Length)
            Assert.Equal("STK|S333|1001", strFirst.Last())
            Assert.Equal("STK|S334|1002", File.ReadAllLines(strFiles.Single(Function(f) Path.GetFileName(f) Like "######_0002_STK.txt")).First())
            Dim myRequests As List(Of String) = myDb.Requests
            ' Single also proves that the stock was selected only once for both batches.
            Dim strSelect As String = myRequests.Single(Function(r) r.StartsWith("pfSyncWMSBCSAcStockCompanySelect"))
            ' ValueOf reads the parameters out of the call text: the task ID and the update-only
            ' flag Y.
            Assert.Equal("WMSBCS_EXP_STOCK Y", JobTestData.ValueOf(strSelect, "AcWMSBCSTaskMID") & " " & JobTestData.ValueOf(strSelect, "IsUpdateOnly"))
            ' One task-log row is expected per file, each carrying that file's line count.
            Assert.Equal({"1002", "498"}, myRequests.Where(Function(r) r.StartsWith("pfAcWMSBCSProjectTaskLogMAddNewUpdateExists")).Select(Function(r) JobTestData.ValueOf(r, "RecordPresented")))
            ' The last process-log call carries the run's final status.
            Assert.Equal("Success", JobTestData.ValueOf(myRequests.Last(Function(r) r.StartsWith("pfSetAcWMSBCSProjectTaskAsProcessLog")), "SyncStatus"))

            ' A missing export folder: nothing is asked of the database, the log says why.
            myManager.ExportPath = Path.Combine(strExport, "missing") & Path.DirectorySeparatorChar
            ' Even with the export folder gone, the task returns True and only logs the problem.
            Assert.True(myManager.DoTask_EXP_STOCK())
            Assert.Contains("Export File Directory not found", myManager.SyncErrorLog.ToString)
            ' myRequests was copied before this second run, so equal counts prove the run sent
            ' nothing to the database.
            Assert.Equal(myRequests.Count, myDb.Requests.Count)
        End Using
    End Sub

    <Fact>
    Public Sub WmsDocumentExports_LogAnEmptyDocumentListAsNothingToExport_AsTheStockExportDoes()
        Using myDb As New ScriptedDatabase()
            ' Neither list procedure finds a document.
            myDb.Answer("pfGetWMSBCSAcStockTransitSelect", JobTestData.NewTable("DocumentNo"))
            ' NewTable with a column and no rows gives an empty result set: the procedure answers,
            ' but finds no document.
            myDb.Answer("pfGetWMSBCSAcCusSalesOrderVoidSelect", JobTestData.NewTable("DocumentNo"))
            Dim strExport As String = JobTestData.NewFolder()
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ExportPath = strExport

            ' Both tasks return True on an empty list; the difference from a real export shows
            ' only in the log rows below.
            Assert.True(myManager.DoTask_EXP_STOCK_TRANSIT())
            Assert.True(myManager.DoTask_EXP_SALES_ORDER_VOID())

            ' Each run writes no file and one task log row saying there was nothing to export.
            Assert.Empty(Directory.GetFiles(strExport))
            Dim myRequests As List(Of String) = myDb.Requests
            ' The expected pairs are in run order, each with a zero count and the same no-records
            ' text the stock export writes.
            Assert.Equal({"WMSBCS_EXP_STOCK_TRANSIT 0 No records found to be exported", "WMSBCS_EXP_SALES_ORDER_VOID 0 No records found to be exported"},
                         myRequests.Where(Function(r) r.StartsWith("pfAcWMSBCSProjectTaskLogMAddNewUpdateExists")).Select(Function(r) JobTestData.ValueOf(r, "AcWMSBCSTaskMID") & " " & JobTestData.ValueOf(r, "RecordPresented") & " " & JobTestData.ValueOf(r, "RecordLog")))
            Assert.Equal({"Success", "Success"}, myRequests.Where(Function(r) r.StartsWith("pfSetAcWMSBCSProjectTaskAsProcessLog")).Select(Function(r) JobTestData.ValueOf(r, "SyncStatus")))
        End Using
    End Sub

    <Fact>
    Public Sub WmsGrnImport_PostsAGoodFileWithItsDiscounts_AndMovesABadFileToError()
        Using myDb As New ScriptedDatabase()
            ' Queries naming AcSupGoodsReceiveNoteM get no rows, while each lookup key in the loop
            ' below gets one row holding 1.
            myDb.Answer("FROM AcSupGoodsReceiveNoteM", JobTestData.NewTable("Result"))
            ' This rule is added before the loop's broader "FROM AcSupPurchaseOrderM" key because
            ' the first matching rule wins. In the other order, the supplier query would get the
            ' Result row instead of SUP1.
            myDb.Answer("AS AcSupplierID FROM AcSupPurchaseOrderM", JobTestData.NewTable("AcSupplierID", {"SUP1"}))
            For Each strFound As String In {"FROM AcWMSBCSLocation", "FROM AcSupPurchaseOrderM", "FROM AcStockCompany", "FROM AcSupPurchaseOrderD", "FROM AcSupPurchaseOrderMatchH"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            Dim strImport As String = JobTestData.NewFolder()
            ' Fields are split on semicolons. Going by the assertions, field 3 is the receipt
            ' number, field 8 a 14-digit timestamp, then line number, SKU, name, quantity, unit
            ' and unit price, and the last field is the line's net amount.
            File.WriteAllLines(strImport & "A0001.grn", {
                "POGRN;N;GRN001;PO001;PO001;WH1;CO1;20250301101500;1;SKU1;Item one;4;PCS;12.50;0;45.00",
                "POGRN;N;GRN001;PO001;PO001;WH1;CO1;20250301101500;2;SKU2;Item two;2;PCS;10.00;0;20.00"})
            ' The only difference from a good line is the dashed date in field 8, and that is what
            ' sends this file to Error.
            File.WriteAllLines(strImport & "B0002.grn", {"POGRN;N;GRN002;PO001;PO001;WH1;CO1;2025-03-01;1;SKU1;Item one;1;PCS;12.50;0;12.50"})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_SUPPLIER_GRN())

            ' Header totals: list value 4 x 12.50 + 2 x 10.00, discount 50.00 - 45.00 on line 1.
            Dim myRequests As List(Of String) = myDb.Requests
            ' Single proves one master row for the whole file, although the file has two lines.
            Dim strMaster As String = myRequests.Single(Function(r) r.StartsWith("pfWMSBCSImportSupGoodsReceiveNoteM"))
            Assert.Equal("GRN001", JobTestData.ValueOf(strMaster, "ReceiptNo"))
            Assert.Equal("5.00", JobTestData.ValueOf(strMaster, "TotalDiscount"))
            Assert.Equal("70.00", JobTestData.ValueOf(strMaster, "TotalPrice"))
            ' The compact timestamp comes back split into date and time parts, read as year,
            ' month, day, hour, minute and second.
            Assert.Equal("2025-03-01 10:15:00", JobTestData.ValueOf(strMaster, "GRNConfirmDt"))
            ' The detail lines arrive as one SQL batch that names the procedure in brackets with
            ' literal arguments. That is why the checks below match quoted argument lists rather
            ' than using ValueOf.
            Dim strDetail As String = myRequests.Single(Function(r) r.Contains("[pfWMSBCSImportSupGoodsReceiveNoteD]"))
            Assert.Contains("'GRN001', 'PO001', 'WH1', 'CO1', 1, 1, 'SKU1', 'Item one', 4, 'PCS', 12.50, 45.00, 5.00", strDetail)
            Assert.Contains("'GRN001', 'PO001', 'WH1', 'CO1', 2, 2, 'SKU2', 'Item two', 2, 'PCS', 10.00, 20.00, 0.00", strDetail)
            ' The receipt is posted after it is saved, and the posted file moves to Processed.
            Assert.Contains(myRequests, Function(r) r.Contains("pfPostSupGoodsReceiveNote 'GRN001'"))
            Assert.True(File.Exists(strImport & "Processed\A0001.grn"))

            ' The file with a bad date is logged, moved to Error and never saved.
            Assert.True(File.Exists(strImport & "Error\B0002.grn"))
            ' The negative check covers both the master import and the detail import for GRN002.
            Assert.DoesNotContain(myRequests, Function(r) r.Contains("GRN002") AndAlso r.Contains("ImportSupGoodsReceiveNote"))
            Assert.Contains("Incorrect Date format : 2025-03-01", myManager.SyncErrorLog.ToString)
            ' Last picks the run's final status. One bad file marks the run Failed, although the
            ' task returned True.
            Assert.Equal("Failed", JobTestData.ValueOf(myRequests.Last(Function(r) r.StartsWith("pfSetAcWMSBCSProjectTaskAsProcessLog")), "SyncStatus"))
        End Using
    End Sub

    <Fact>
    Public Sub WmsGrnImport_PostsALineWhosePoDiffersFromTheHostHeaderPo_WhenBothHaveTheSameSupplier()
        Using myDb As New ScriptedDatabase()
            myDb.Answer("FROM AcSupGoodsReceiveNoteM", JobTestData.NewTable("Result"))
            myDb.Answer("AS AcSupplierID FROM AcSupPurchaseOrderM", JobTestData.NewTable("AcSupplierID", {"SUP1"}))
            For Each strFound As String In {"FROM AcWMSBCSLocation", "FROM AcSupPurchaseOrderM", "FROM AcStockCompany", "FROM AcSupPurchaseOrderD", "FROM AcSupPurchaseOrderMatchH"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            Dim strImport As String = JobTestData.NewFolder()
            ' Field 4 holds PO002 and field 5 holds PO001. The supplier query answers SUP1
            ' whichever PO it names, so both resolve to the same supplier.
            File.WriteAllLines(strImport & "A0001.grn", {"POGRN;N;GRN003;PO002;PO001;WH1;CO1;20250301101500;1;SKU1;Item one;4;PCS;12.50;0;50.00"})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_SUPPLIER_GRN())

            Assert.True(File.Exists(strImport & "Processed\A0001.grn"))
            Assert.Contains(myDb.Requests, Function(r) r.Contains("pfPostSupGoodsReceiveNote 'GRN003'"))
            ' The mismatch message must not appear when the suppliers agree.
            Assert.DoesNotContain("mismatched Supplier ID", myManager.SyncErrorLog.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub WmsGrnImport_LeavesAFileOfAnotherCompanyInTheImportFolder_Unlocked()
        Using myDb As New ScriptedDatabase()
            Dim strImport As String = JobTestData.NewFolder()
            ' Field 7 carries company code CO2, which differs from the manager's CO1.
            File.WriteAllLines(strImport & "A0001.grn", {"POGRN;N;GRN004;PO001;PO001;WH1;CO2;20250301101500;1;SKU1;Item one;4;PCS;12.50;0;50.00"})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            ' Y turns on the per-company file check that this test exercises against
            ' WMSCompanyCode.
            myManager.IsImportFileByWMSCompanyCode = "Y"
            myManager.WMSCompanyCode = "CO1"

            Assert.True(myManager.DoTask_IMP_SUPPLIER_GRN())

            ' The file waits for its own company's run, and nothing of this run still holds it open.
            Using myFile As New FileStream(strImport & "A0001.grn", FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                ' Opening with FileShare.None throws if any handle to the file is still open, so
                ' reaching this line proves the job released it. The length check shows the file
                ' was not emptied.
                Assert.True(myFile.Length > 0)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WmsRequisitionStockTakeAndReceiptImports_MoveAFileWithAShortOrNonNumericLineToError_AndStillPostTheNextFile()
        Using myDb As New ScriptedDatabase()
            ' "AcSupGoodsRe" is a prefix of both the receive-note and the return-note table names,
            ' so this one empty-result rule covers both.
            myDb.Answer("AcSupPurchaseOrderReqM", JobTestData.NewTable("Result"))
            myDb.Answer("FROM AcStockTakeM", JobTestData.NewTable("Result"))
            myDb.Answer("AcSupGoodsRe", JobTestData.NewTable("Result"))
            ' The specific keys are added before the loop's broad "AcStockCompany" and "FROM
            ' AcSupPurchaseOrder" keys because the first rule whose key the text contains wins.
            myDb.Answer("AS AcSupplierID FROM AcSupPurchaseOrderM", JobTestData.NewTable("AcSupplierID", {"SUP1"}))
            myDb.Answer("SELECT StockCost FROM AcStockCompany", JobTestData.NewTable("StockCost", {2D}))
            myDb.Answer("SELECT StockPrice1 FROM AcStockCompany", JobTestData.NewTable("StockPrice1", {3D}))
            myDb.Answer("SELECT ItemUnitPrice FROM", JobTestData.NewTable("ItemUnitPrice", {12.5D}))
            ' A key beginning with ".." matches three-part names written as database..table.
            For Each strFound As String In {"sysdatabases", "AcWMSBCSLocation", "AcSupPORequestor", "AcStockCompany", "FROM AcSupPurchaseOrder", "AcSupplier WHERE", "..AcLocation", "..AcCusDeliveryOrder"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            Dim strImport As String = JobTestData.NewFolder()
            ' Eight fields, two fewer than the good requisition file A0002.orp.
            File.WriteAllLines(strImport & "A0001.orp", {"WH1;PR001;ST1;Shop one;20250301101500;DB1;1;SKU1"})
            File.WriteAllLines(strImport & "A0002.orp", {"WH1;PR002;ST1;Shop one;20250301101500;DB1;1;SKU1;2;PCS"})
            ' Eight fields against the nine of the good A0002.ib.
            File.WriteAllLines(strImport & "A0001.ib", {"STK;ST001;WH1;CO1;20250301101500;SKU1;Item one;4"})
            File.WriteAllLines(strImport & "A0002.ib", {"STK;ST002;WH1;CO1;20250301101500;SKU1;Item one;4;PCS"})
            ' Same as the good files, except that "four" stands where the quantity goes.
            File.WriteAllLines(strImport & "A0003.orp", {"WH1;PR003;ST1;Shop one;20250301101500;DB1;1;SKU1;four;PCS"})
            File.WriteAllLines(strImport & "A0003.ib", {"STK;ST003;WH1;CO1;20250301101500;SKU1;Item one;four;PCS"})
            ' A receipt, a return and an interco receipt job each get a short line, a word for a
            ' quantity and a good file.
            Dim fnLines As New Dictionary(Of String, Func(Of String, String, String)) From {
                {".grn", Function(d, q) String.Format("POGRN;N;{0};PO001;PO001;WH1;CO1;20250301101500;1;SKU1;Item one;{1};PCS;12.50;0;50.00", d, q)},
                {".do", Function(d, q) String.Format("GRTN;RTS;{0};PO001;WH1;CO1;20250301101500;SUP1;Supplier one;;;;;;;1;SKU1;Item one;{1};PCS;", d, q)},
                {".zalvenix", Function(d, q) String.Format("INTERCO-GRN;N;{0};DO001;WH1;CO1;20250301101500;;WH1;ST1;1;SKU1;Item one;{1};PCS;SRC;TGT;SUP1", d, q)}}
            ' Three files per extension: B0001 keeps only the first four fields, B0002 has "four"
            ' as its quantity, and B0003 is complete.
            For Each myJob In fnLines
                ' The document prefix is the two letters after the dot, upper-cased: ".grn" gives
                ' GR, ".do" DO and ".zalvenix" ZA. The documents are therefore GR1 to GR3, DO1 to
                ' DO3 and ZA1 to ZA3.
                Dim strDoc As String = myJob.Key.Substring(1, 2).ToUpper()
                ' Take(4) keeps, for example, "POGRN;N;GR1;PO001" of the receipt line.
                File.WriteAllLines(strImport & "B0001" & myJob.Key, {String.Join(";", myJob.Value(strDoc & "1", "4").Split(";"c).Take(4))})
                File.WriteAllLines(strImport & "B0002" & myJob.Key, {myJob.Value(strDoc & "2", "four")})
                File.WriteAllLines(strImport & "B0003" & myJob.Key, {myJob.Value(strDoc & "3", "4")})
            Next
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            ' The five tasks run in turn on the same folder; the checks below show where each file
            ' ended up.
            Assert.True(myManager.DoTask_IMP_SUPPLIER_PR_ORP())
            Assert.True(myManager.DoTask_IMP_STOCK_TAKE())
            Assert.True(myManager.DoTask_IMP_SUPPLIER_GRN())
            Assert.True(myManager.DoTask_IMP_SUPPLIER_GRTN_RTS())
            Assert.True(myManager.DoTask_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO())

            ' Every short or non-numeric file of every job is expected in Error.
            For Each strFile As String In {"A0001.orp", "A0001.ib", "A0003.orp", "A0003.ib", "B0001.grn", "B0002.grn", "B0001.do", "B0002.do", "B0001.zalvenix", "B0002.zalvenix"}
                Assert.True(File.Exists(strImport & "Error\" & strFile), strFile)
            Next
            For Each strFile As String In {"A0002.orp", "A0002.ib", "B0003.grn", "B0003.do", "B0003.zalvenix"}
                Assert.True(File.Exists(strImport & "Processed\" & strFile), strFile)
            Next
            Dim myRequests As List(Of String) = myDb.Requests
            ' Only the complete files are posted, each under its own document number.
            For Each strPost As String In {"pfPostSupPurchaseOrderReqMatching 'PR002'", "pfPostStockTake 'ST002'", "pfPostSupGoodsReceiveNote 'GR3'", "pfPostSupGoodsReturnNote 'DO3'", "pfPostSupGoodsReceiveNote 'ZA3'"}
                Assert.Contains(myRequests, Function(r) r.Contains(strPost))
            Next
            ' The negative check covers both import and post calls for every bad document, so a
            ' bad file imported even in part would fail here.
            Assert.DoesNotContain(myRequests, Function(r) (r.Contains("PR001") AndAlso r.Contains("ImportSupPurchaseOrderReq")) OrElse (r.Contains("ST001") AndAlso r.Contains("ImportStockTake")) OrElse
                                                          ((r.Contains("ImportSupGoods") OrElse r.Contains("PostSupGoods")) AndAlso {"GR1", "GR2", "DO1", "DO2", "ZA1", "ZA2"}.Any(Function(d) r.Contains(d))))
        End Using
    End Sub

    <Fact>
    Public Sub WmsReceiptAndReturnImports_MoveAFileWhoseLaterRowIsAnotherTypeToError_InsteadOfPostingItsFirstRows()
        Using myDb As New ScriptedDatabase()
            myDb.Answer("AcSupGoodsRe", JobTestData.NewTable("Result"))
            myDb.Answer("AS AcSupplierID FROM AcSupPurchaseOrderM", JobTestData.NewTable("AcSupplierID", {"SUP1"}))
            myDb.Answer("SELECT StockCost FROM AcStockCompany", JobTestData.NewTable("StockCost", {2D}))
            myDb.Answer("SELECT ItemUnitPrice FROM", JobTestData.NewTable("ItemUnitPrice", {12.5D}))
            For Each strFound As String In {"sysdatabases", "AcWMSBCSLocation", "AcStockCompany", "FROM AcSupPurchaseOrder", "AcSupplier WHERE", "..AcLocation", "..AcCusDeliveryOrder"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            ' Each file's first row is good; its second row is of the type another job imports.
            Dim strImport As String = JobTestData.NewFolder()
            Dim strGrn As String = "{0};N;GR1;PO001;PO001;WH1;CO1;20250301101500;{1};SKU1;Item one;4;PCS;12.50;0;50.00"
            ' The second row differs from the first only in its type and its line number in field
            ' 9, so the type alone makes the file bad.
            File.WriteAllLines(strImport & "A0001.grn", {String.Format(strGrn, "POGRN", 1), String.Format(strGrn, "ECOMMRTN", 2)})
            Dim strRts As String = "GRTN;{0};RT1;PO001;WH1;CO1;20250301101500;SUP1;Supplier one;;;;;;;{1};SKU1;Item one;2;PCS;"
            ' For the return job the changed field is the second one, the order type, which goes
            ' from RTS to ECOM.
            File.WriteAllLines(strImport & "A0001.do", {String.Format(strRts, "RTS", 1), String.Format(strRts, "ECOM", 2)})
            Dim strInterco As String = "{0};N;IC1;DO001;WH1;CO1;20250301101500;;WH1;ST1;{1};SKU1;Item one;2;PCS;SRC;TGT;SUP1"
            File.WriteAllLines(strImport & "A0001.zalvenix", {String.Format(strInterco, "INTERCO-GRN", 1), String.Format(strInterco, "INTERCO-RETURN", 2)})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_SUPPLIER_GRN())
            ' Each message is checked right after its own task. The log accumulates on the
            ' manager, so a later check could otherwise pass on an earlier task's text.
            Assert.Contains("Incorrect Document Type: ECOMMRTN", myManager.SyncErrorLog.ToString)
            Assert.True(myManager.DoTask_IMP_SUPPLIER_GRTN_RTS())
            Assert.Contains("Incorrect Order Type: ECOM", myManager.SyncErrorLog.ToString)
            Assert.True(myManager.DoTask_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO())
            Assert.Contains("Incorrect Document Type: INTERCO-RETURN", myManager.SyncErrorLog.ToString)

            For Each strFile As String In {"A0001.grn", "A0001.do", "A0001.zalvenix"}
                Assert.True(File.Exists(strImport & "Error\" & strFile), strFile)
            Next
            ' No receipt or return was imported or posted, not even the valid first rows.
            Assert.DoesNotContain(myDb.Requests, Function(r) r.Contains("ImportSupGoods") OrElse r.Contains("PostSupGoods"))
        End Using
    End Sub

    <Fact>
    Public Sub WmsStockTakeImport_DatesAMorningCountOnItsDay_AndAnAfternoonCountOnTheNext()
        Using myDb As New ScriptedDatabase()
            myDb.Answer("FROM AcStockTakeM", JobTestData.NewTable("Result"))
            myDb.Answer("SELECT StockCost FROM AcStockCompany", JobTestData.NewTable("StockCost", {2D}))
            myDb.Answer("SELECT StockPrice1 FROM AcStockCompany", JobTestData.NewTable("StockPrice1", {3D}))
            For Each strFound As String In {"FROM AcWMSBCSLocation", "FROM AcStockCompany"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            Dim strImport As String = JobTestData.NewFolder()
            ' The two counts differ only in time of day: 10:15:00 here, 14:30:00 in B0002.ib.
            File.WriteAllLines(strImport & "A0001.ib", {"STK;ST001;WH1;CO1;20250301101500;SKU1;Item one;4;PCS"})
            File.WriteAllLines(strImport & "B0002.ib", {"STK;ST002;WH1;CO1;20250301143000;SKU1;Item one;2;PCS"})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_STOCK_TAKE())

            Dim myMasters = myDb.Requests.Where(Function(r) r.StartsWith("pfDALVITOImportStockTakeM")).ToList()
            ' The 10:15 count is expected dated at midnight of its own day, and the 14:30 count at
            ' midnight of the following day. OrderBy makes the check independent of the order in
            ' which the files were read.
            Assert.Equal({"ST001 2025-03-01 00:00:00", "ST002 2025-03-02 00:00:00"}, myMasters.Select(Function(r) JobTestData.ValueOf(r, "StockTakeNo") & " " & JobTestData.ValueOf(r, "DocDt")).OrderBy(Function(r) r))
        End Using
    End Sub

    ''' <summary>
    ''' The franchisee row of AcNornenoFranchisee, uploading to a local port nothing listens on.
    ''' </summary>
    Private Shared Function NewFranchisee(paramProtocol As String) As DataTable
        ' The returned table answers any query naming AcNornenoFranchisee. FreePort gives a
        ' loopback port whose listener is already stopped, so the upload cannot connect.
        Return JobTestData.NewTable("AcNornenoFranchiseeID,CustomerCode,FtpProtocol,FtpHost,FtpPort,FtpUserName,FtpPassword,FtpRemotePath",
                                    {"F1", "C01", paramProtocol, "localhost", JobTestData.FreePort().ToString, "user", "secret", "/in"})
    End Function

    <Fact>
    Public Sub WmsZalvenixIntercoInvoiceImport_MovesAFileWhosePostFailsOrWhoseLaterRowIsAnotherTypeToError_AndPostsTheNextFile()
        Using myDb As New ScriptedDatabase()
            ' Queries naming ..AcCusInvoiceM get no rows; each lookup key in the loop gets one row
            ' holding 1.
            myDb.Answer("..AcCusInvoiceM", JobTestData.NewTable("Result"))
            myDb.Answer("SELECT ItemUnitPrice FROM", JobTestData.NewTable("ItemUnitPrice", {12.5D}))
            For Each strFound As String In {"sysdatabases", "..AcLocation", "..AcCustomer", "..AcCusDeliveryOrderM", "..AcStockCompany", "..AcCusDeliveryOrderD"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            ' Fail answers the post of INV001 with SQL error 50000 and this message. The call is
            ' still recorded in Requests before the error goes back.
            myDb.Fail("pfPostCusInvoice 'INV001'", "The posting period is closed.")
            ' t is the document type in field 1 and d the document number in field 3.
            Dim fnLine As Func(Of String, String, String) = Function(t, d) String.Format("{0};N;{1};DO001;WH1;CO1;20250301101500;;WH1;ST1;1;SKU1;Item one;2;PCS;SRC;TGT;CUS1", t, d)
            Dim strImport As String = JobTestData.NewFolder()
            File.WriteAllLines(strImport & "A0001.zalvenix", {fnLine("INTERCO-RETURN", "INV001")})
            ' A0002 starts with a valid row, followed by an INTERCO-SALES row.
            File.WriteAllLines(strImport & "A0002.zalvenix", {fnLine("INTERCO-RETURN", "INV002"), fnLine("INTERCO-SALES", "INV002")})
            File.WriteAllLines(strImport & "A0003.zalvenix", {fnLine("INTERCO-RETURN", "INV003")})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_CUSTOMER_INV_ZALVENIX_INTERCO())

            Assert.True(File.Exists(strImport & "Error\A0001.zalvenix"))
            Assert.True(File.Exists(strImport & "Error\A0002.zalvenix"))
            ' A0003 must still be posted after the two files before it failed.
            Assert.True(File.Exists(strImport & "Processed\A0003.zalvenix"))
            Assert.Contains(myDb.Requests, Function(r) r.Contains("pfPostCusInvoice 'INV003'"))
            ' Nothing of INV002 was imported, not even its valid first row.
            Assert.DoesNotContain(myDb.Requests, Function(r) r.Contains("INV002") AndAlso r.Contains("ZalvenixInterco"))
            Assert.Contains("Incorrect Document Type: INTERCO-SALES", myManager.SyncErrorLog.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub WmsImports_MoveAFileWhoseFirstLineHasTooFewFieldsToError_InsteadOfStoppingTheRun()
        Using myDb As New ScriptedDatabase()
            Dim strImport As String = JobTestData.NewFolder()
            ' No rules are set, so any call would get one row affected and no rows. A0001 has five
            ' fields, A0002 six, and A0003, A0004 and A0005 four each.
            File.WriteAllLines(strImport & "A0001.wlt", {"TRANSFER;N;T001;WH1;CO1"})
            File.WriteAllLines(strImport & "A0002.gi", {"DO;ECOM;DO001;PR001;WH1;CO1"})
            File.WriteAllLines(strImport & "A0003.grn", {"ECOMMRTN;N;RN001;PO001"})
            File.WriteAllLines(strImport & "A0004.adj", {"ADJ;AD001;WH1;CO1"})
            File.WriteAllLines(strImport & "A0005.ibtc", {"TRANSFER;N;TF001;H001"})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_STOCK_TRANSFER_WLT())
            Assert.True(myManager.DoTask_IMP_CUSTOMER_DO_INTERCO())
            Assert.True(myManager.DoTask_IMP_CUSTOMER_CREDIT_NOTE())
            Assert.True(myManager.DoTask_IMP_STOCK_ADJUSTMENT())
            Assert.True(myManager.DoTask_IMP_STOCK_TRANSFER_IBTC())

            Assert.True(File.Exists(strImport & "Error\A0001.wlt"))
            Assert.True(File.Exists(strImport & "Error\A0002.gi"))
            Assert.True(File.Exists(strImport & "Error\A0003.grn"))
            Assert.True(File.Exists(strImport & "Error\A0004.adj"))
            Assert.True(File.Exists(strImport & "Error\A0005.ibtc"))
            ' Only the four-field count is checked by text.
            Assert.Contains("Incorrect number of fields: 4", myManager.SyncErrorLog.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub WmsTransferAndCreditNoteImports_MoveAFileWhoseLaterLineIsAnotherDocumentTypeToError_InsteadOfPostingTheLinesBeforeIt()
        Using myDb As New ScriptedDatabase()
            myDb.Answer("FROM AcStockTransferM", JobTestData.NewTable("Result"))
            myDb.Answer("FROM AcCusCreditNoteM", JobTestData.NewTable("Result"))
            ' The key matches the unit-price query text as the job writes it, answering 3.
            myDb.Answer("ISNULL(ItemUnitPrice,0)", JobTestData.NewTable("ItemUnitPrice", {3D}))
            For Each strFound As String In {"FROM AcWMSBCSLocation", "FROM AcLocation", "FROM AcStockTransitM", "FROM AcStockTransitD", "FROM AcStockCompany", "FROM AcCusSalesOrderM", "SELECT 1 AS Result FROM AcCusSalesOrderD"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            ' Each file: a good first line, then the same line as another document type.
            Dim fnLines As Func(Of String, String()) = Function(l) {l, "RECEIPT" & l.Substring(l.IndexOf(";"c))}
            Dim strImport As String = JobTestData.NewFolder()
            ' fnLines turns a line into a pair: the line itself, and the same line with its first
            ' field replaced by RECEIPT. For example, "TRANSFER;N;TF001;..." also gives
            ' "RECEIPT;N;TF001;...".
            File.WriteAllLines(strImport & "A0001.ibtc", fnLines("TRANSFER;N;TF001;H001;CO1;20250301101500;LOC1;WH2;;1;SKU1;Item one;2;PCS;;;;;"))
            File.WriteAllLines(strImport & "A0002.wlt", fnLines("TRANSFER;N;TF002;WH1;CO1;20250301101500;WH2;WH3;;SKU1;Item one;2;PCS"))
            File.WriteAllLines(strImport & "A0003.zalvenix", fnLines("TRANSFER;N;TF003;WH1;CO1;20250301101500;;WH2;LOC2;1;SKU1;Item one;2;PCS"))
            File.WriteAllLines(strImport & "A0004.grn", fnLines("ECOMMRTN;N;RN004;PO001;SO001;WH1;CO1;20250301101500;1;SKU1;Item one;2;PCS;12.50;0;25.00"))
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_STOCK_TRANSFER_IBTC())
            Assert.True(myManager.DoTask_IMP_STOCK_TRANSFER_WLT())
            Assert.True(myManager.DoTask_IMP_STOCK_TRANSFER_ZALVENIX())
            Assert.True(myManager.DoTask_IMP_CUSTOMER_CREDIT_NOTE())

            For Each strFile As String In {"A0001.ibtc", "A0002.wlt", "A0003.zalvenix", "A0004.grn"}
                Assert.True(File.Exists(strImport & "Error\" & strFile), strFile)
            Next
            ' None of the four files posted its valid first line.
            Assert.DoesNotContain(myDb.Requests, Function(r) r.Contains("pfPostStockTransfer") OrElse r.Contains("pfPostCusCreditNote"))
            Assert.Contains("Incorrect Document Type: RECEIPT", myManager.SyncErrorLog.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub NornenoSales_WritesYesterdaysCsv_AndRecordsAFailedFtpUpload()
        ' Try/Finally removes the output folder under the program folder even when an assertion
        ' fails.
        Try
            Using myDb As New ScriptedDatabase()
                ' The protocol is "FTP" here and lower-case "sftp" in the inventory test; both
                ' point at a port nothing listens on.
                myDb.Answer("FROM AcNornenoFranchisee", NewFranchisee("FTP"))
                ' The second row has a comma inside the shop name, to check CSV quoting.
                myDb.Answer("pfGetNornenoSalesDataInterface", JobTestData.NewTable("CustomerCode,ShopCode,ShopName,TransactionDate,ArticleNo,Size,Quantity,SellingPrice,EAN13Code,ReceiptNumbers,NornenoCRMNumber",
                                                                                  {"C01", "S1", "Shop One", "2025-03-01", "A100", "42", "2", "199.90", "9551234567890", "R1", "M9"},
                                                                                  {"C01", "S2", "Shop Two, Mall", "2025-03-01", "A100", "42", "1", "199.90", "9551234567890", "R2", "M9"}))
                ' The document date is yesterday. The file name writes it as day, month and year
                ' with no separators.
                Dim dtmDocument As Date = Today.AddDays(-1)
                Dim strFile As String = String.Format("{0}\{1}\MY_ST_C01_{2}.csv", Application.StartupPath, "Common\NORNENO\SALES DATA INTERFACE", dtmDocument.ToString("ddMMyyyy"))
                ' Deleted first so a file left by an earlier run cannot satisfy the assertion;
                ' File.Delete does nothing when the file is absent.
                File.Delete(strFile)

                Dim myTask As New Process_Norneno_Sales_Data_Interface
                ' The trigger method given here comes back as AUTO in the status call below.
                myTask.RunProcess(JobTestData.NewConnection(myDb), Process_Norneno_Sales_Data_Interface.SyncTriggerMethodEnum.Auto)

                ' The header row separates names with a comma and a space, data rows with a plain
                ' comma. A field containing a comma is wrapped in double quotes.
                Assert.Equal({"Customer Code, Shop Code, Shop Name, Transaction Date, Article No, Size, Quantity, Selling Price, EAN 13 Code, Receipt Numbers, Norneno CRM Number",
                              "C01,S1,Shop One,2025-03-01,A100,42,2,199.90,9551234567890,R1,M9",
                              "C01,S2,""Shop Two, Mall"",2025-03-01,A100,42,1,199.90,9551234567890,R2,M9"}, File.ReadAllLines(strFile))
                Dim myRequests As List(Of String) = myDb.Requests
                ' Dates reach the database as midnight of the document date.
                Dim strDate As String = dtmDocument.ToString("yyyy-MM-dd 00:00:00")
                Dim strData As String = myRequests.Single(Function(r) r.Contains("pfGetNornenoSalesDataInterface"))
                Assert.Equal(strDate, JobTestData.ValueOf(strData, "DateFrom"))
                Assert.Equal(strDate, JobTestData.ValueOf(strData, "DateTo"))
                ' The upload failed: recorded as FAILED for the franchisee, the file stays unsent.
                Dim strStatus As String = myRequests.Single(Function(r) r.Contains("pfSetNornenoSalesSubmissionStatus"))
                Assert.Equal("FAILED", JobTestData.ValueOf(strStatus, "ProcessStatus"))
                Assert.Equal("AUTO", JobTestData.ValueOf(strStatus, "ProcessMethod"))
                Assert.Equal(strDate, JobTestData.ValueOf(strStatus, "DocumentDate"))
                Assert.NotEqual(String.Empty, JobTestData.ValueOf(strStatus, "ProcessLog"))
                ' The run's own status stays Success: the failed upload is recorded against the
                ' franchisee, not as a failed run.
                Assert.Equal(Process_Norneno_Sales_Data_Interface.SyncStatusEnum.Success, myTask.SyncStatus)
            End Using
        Finally
            JobTestData.DoDeleteOutput("Common\NORNENO\SALES DATA INTERFACE")
        End Try
    End Sub

    <Fact>
    Public Sub NornenoInventorySnapshot_WritesTheWeekCsv_AndRecordsAFailedSftpUpload()
        Try
            Using myDb As New ScriptedDatabase()
                myDb.Answer("FROM AcNornenoFranchisee", NewFranchisee("sftp"))
                myDb.Answer("pfGetNornenoInventoryDataInterface", JobTestData.NewTable("CustomerCode,ShopCode,ShopName,ReceivedDate,EAN13Code,PostingDate,ArticleNo,Size,Quantity",
                                                                                      {"C01", "S1", "Shop One", "2025-03-01", "9551234567890", "2025-03-02", "A100", "42", "7"}))
                ' The inventory file is named after today, not yesterday.
                Dim strFile As String = String.Format("{0}\{1}\MY_IVT_C01_{2}.csv", Application.StartupPath, "Common\NORNENO\INVENTORY SNAPSHOT DATA INTERFACE", Today.ToString("ddMMyyyy"))
                File.Delete(strFile)

                Dim myTask As New Process_Norneno_Inventory_Snapshot_Data_Interface
                myTask.RunProcess(JobTestData.NewConnection(myDb), Process_Norneno_Inventory_Snapshot_Data_Interface.SyncTriggerMethodEnum.Manual)

                Assert.Equal({"Customer Code, Shop Code, Shop Name, Received Date, EAN 13 Code, PostingDate, Article No, Size, Quantity",
                              "C01,S1,Shop One,2025-03-01,9551234567890,2025-03-02,A100,42,7"}, File.ReadAllLines(strFile))
                Dim myRequests As List(Of String) = myDb.Requests
                Dim strData As String = myRequests.Single(Function(r) r.Contains("pfGetNornenoInventoryDataInterface"))
                ' The window covers seven days ending today: DateFrom is today minus six and
                ' AsAtDate is today, both at midnight.
                Assert.Equal(Today.AddDays(-6).ToString("yyyy-MM-dd 00:00:00"), JobTestData.ValueOf(strData, "DateFrom"))
                Assert.Equal(Today.ToString("yyyy-MM-dd 00:00:00"), JobTestData.ValueOf(strData, "AsAtDate"))
                Dim strStatus As String = myRequests.Single(Function(r) r.Contains("pfSetNornenoInventorySubmissionStatus"))
                Assert.Equal("FAILED", JobTestData.ValueOf(strStatus, "ProcessStatus"))
                ' The Manual trigger comes back as MANUAL.
                Assert.Equal("MANUAL", JobTestData.ValueOf(strStatus, "ProcessMethod"))
            End Using
        Finally
            JobTestData.DoDeleteOutput("Common\NORNENO\INVENTORY SNAPSHOT DATA INTERFACE")
        End Try
    End Sub

    <Fact>
    Public Sub ImageServerDownload_RecordsEachServersImagesUnderItsOwnID_AndNotTheEarlierServersToo()
        Try
            Dim bytImage As Byte()
            ' A 2 x 2 bitmap saved as JPEG, so the served files hold valid image data.
            Using myBitmap As New System.Drawing.Bitmap(2, 2), myStream As New MemoryStream()
                myBitmap.Save(myStream, System.Drawing.Imaging.ImageFormat.Jpeg)
                bytImage = myStream.ToArray()
            End Using
            ' The FTP sink serves one file in each of two folders. Each key is the full remote
            ' path that RETR asks for.
            Using myDb As New ScriptedDatabase(), myFtp As New JobFtpSink(New Dictionary(Of String, Byte()) From {{"/one/A100_EA.jpg", bytImage}, {"/two/B200_EA.jpg", bytImage}})
                ' Both servers share the sink's port and differ only in ID, company and remote
                ' path. LastSyncDate is DBNull in the first row, so NewTable makes that column
                ' text.
                myDb.Answer("FROM AcImageServer WHERE IsActive", JobTestData.NewTable("AcImageServerID,AcCompanyID,LastSyncDate,FtpProtocol,FtpHost,FtpPort,FtpUserName,FtpPassword,FtpRemotePath",
                                                                                    {"IS1", "C1", DBNull.Value, "FTP", "127.0.0.1", myFtp.Port.ToString, "user", "secret", "/one"},
                                                                                    {"IS2", "C2", DBNull.Value, "FTP", "127.0.0.1", myFtp.Port.ToString, "user", "secret", "/two"}))

                Dim myTask As New Process_Download_Image_Server
                myTask.RunProcess(JobTestData.NewConnection(myDb), Process_Download_Image_Server.SyncTriggerMethodEnum.Auto)

                Assert.Equal(Process_Download_Image_Server.SyncStatusEnum.Success, myTask.SyncStatus)
                Dim strSaved As String() = myDb.Requests.Where(Function(r) r.Contains("pfAcImageServerDAddNewUpdateExists")).
                    Select(Function(r) JobTestData.ValueOf(r, "AcImageServerID") & " " & JobTestData.ValueOf(r, "AcCompanyID") & " " & JobTestData.ValueOf(r, "FileNameFull")).ToArray()
                ' Each saved row must carry the ID and company of the server its file came from,
                ' and each file must appear once; A100 saved again under IS2 would fail this.
                Assert.Equal({"IS1 C1 A100_EA.jpg", "IS2 C2 B200_EA.jpg"}, strSaved)
            End Using
        Finally
            JobTestData.DoDeleteOutput("Image_Server")
        End Try
    End Sub

    <Fact>
    Public Sub RfidAntzMarkSold_PostsEachSerialAlone_AndRecordsTheReplyPerSerial()
        ' The handler sees the whole request text, so it tells the serials apart by the quoted
        ' "S2" in the JSON body.
        Using myDb As New ScriptedDatabase(), myApi As New JobHttpSink(
                Function(r) Tuple.Create(200, If(r.Contains("""S2"""), "{""responseDetail"":[{""identifier"":""S2"",""success"":false,""message"":""Unknown serial""}]}",
                                                                     "{""responseDetail"":[{""identifier"":""S1"",""success"":true}]}")))
            ' The API URL ends in rfid/, so the mark-sold post is expected at /rfid/MarkSold.
            myDb.Answer("FROM AcRFIDAntzProjectM", JobTestData.NewTable("RFIDAntzAPIURL,RFIDAntzAPIKey,RFIDAntz_DefaultWarehouse_ID", {myApi.BaseUrl & "rfid/", "KEY1", "WH9"}))
            myDb.Answer("pfSyncAcRFIDAntzSerialSalesMSelect", JobTestData.NewTable("RFIDSerialNumber,DocumentNo", {"S1", "D1"}, {"S2", "D2"}))
            ' The task manager takes the log builder as a constructor argument rather than as a
            ' property.
            Dim myManager As New RFIDAntzTaskManager(JobTestData.NewConnection(myDb), New StringBuilder) With {.AcCompanyID = "C1", .AcRFIDAntzProjectMID = "P1", .SyncBy = "PROCESS MANAGER"}

            Assert.True(myManager.DoTask_POST_MARK_SOLD())

            Dim myPosts As List(Of String) = myApi.Requests
            ' Two sold serials give two posts, one serial per post.
            Assert.Equal(2, myPosts.Count)
            Assert.StartsWith("POST /rfid/MarkSold", myPosts(0))
            Assert.Contains("x-api-key: KEY1", myPosts(0))
            ' BodyOf skips the request line and the headers up to the first blank line.
            Dim myBody As JObject = JObject.Parse(JobHttpSink.BodyOf(myPosts(0)))
            Assert.Equal("WH9", CStr(myBody.SelectToken("Listing[0].WarehouseCode")))
            Assert.Equal({"S1"}, myBody.SelectToken("Listing[0].Serials").Values(Of String)())
            Dim myRequests As List(Of String) = myDb.Requests
            ' The first procedure call of the run is expected to be the mark-sold call with
            ' Operation MARK_SOLD, before any API post is recorded.
            Assert.StartsWith("pfPostAcRFIDAntzSerialSalesM @Operation=MARK_SOLD", myRequests.First(Function(r) r.StartsWith("pf")))
            Dim myUpdates = myRequests.Where(Function(r) r.StartsWith("pfUpdateAcRFIDAntzSerialSalesM")).ToList()
            ' One update per serial, in serial order, each with SUCCESS or FAILED taken from that
            ' serial's own reply entry.
            Assert.Equal({"S1 D1 SUCCESS", "S2 D2 FAILED"}, myUpdates.Select(Function(r) String.Join(" ", JobTestData.ValueOf(r, "RFIDSerialNumber"), JobTestData.ValueOf(r, "DocumentNo"), JobTestData.ValueOf(r, "SyncStatus"))))
            ' The stored message comes from the message field of S2's reply entry.
            Assert.Contains("Unknown serial", JobTestData.ValueOf(myUpdates(1), "ResponseMessage"))
        End Using
    End Sub

    <Fact>
    Public Sub RfidAntzMarkSold_RecordsNoEarlierReplyForASerialWhosePostFails()
        Using myDb As New ScriptedDatabase(), myApi As New JobHttpSink(
                Function(r)
                    ' Throwing here makes JobHttpSink drop the connection without replying, so the
                    ' post for S2 fails in transport.
                    If r.Contains("""S2""") Then Throw New IOException("connection lost")
                    Return Tuple.Create(200, "{""responseDetail"":[{""identifier"":""S1"",""success"":true}]}")
                End Function)
            myDb.Answer("FROM AcRFIDAntzProjectM", JobTestData.NewTable("RFIDAntzAPIURL,RFIDAntzAPIKey,RFIDAntz_DefaultWarehouse_ID", {myApi.BaseUrl & "rfid/", "KEY1", "WH9"}))
            myDb.Answer("pfSyncAcRFIDAntzSerialSalesMSelect", JobTestData.NewTable("RFIDSerialNumber,DocumentNo", {"S1", "D1"}, {"S2", "D2"}))
            Dim myManager As New RFIDAntzTaskManager(JobTestData.NewConnection(myDb), New StringBuilder) With {.AcCompanyID = "C1", .AcRFIDAntzProjectMID = "P1", .SyncBy = "PROCESS MANAGER"}

            Assert.True(myManager.DoTask_POST_MARK_SOLD())

            Dim strFailed As String = myDb.Requests.Single(Function(r) r.StartsWith("pfUpdateAcRFIDAntzSerialSalesM") AndAlso JobTestData.ValueOf(r, "RFIDSerialNumber") = "S2")
            Assert.Equal("FAILED", JobTestData.ValueOf(strFailed, "SyncStatus"))
            ' An empty ResponseMessage shows that S1's earlier reply was not reused for S2.
            Assert.Equal(String.Empty, JobTestData.ValueOf(strFailed, "ResponseMessage"))
        End Using
    End Sub

    <Fact>
    Public Sub AlrovikPosSalesUpload_PostsEachSalesOrderWithOneToken_AndRecordsSuccessOrFieldErrors()
        Using myApi As New JobHttpSink(
                Function(r)
                    ' The token call is recognised by its path; the orders are told apart by the
                    ' storePosTrans value in their bodies.
                    If r.Contains("/auth/token") Then Return Tuple.Create(200, "{""success"":true,""entity"":""TOKEN1""}")
                    If r.Contains("""storePosTrans"":""D2""") Then Return Tuple.Create(400, "{""success"":false,""messages"":{""fields"":[{""id"":""store"",""message"":""Store not found""}]}}")
                    Return Tuple.Create(200, "{""success"":true,""entity"":""OK""}")
                End Function), myDb As New ScriptedDatabase()
            ' The asserts expect the calls at /auth/token and /sales/order, built from the base
            ' URL without its trailing slash and the configured endpoints.
            myDb.Answer("FROM AcALROVIKStore", JobTestData.NewTable("BaseUrl,ClientID,ClientPassword,GetAccessTokenEndPoint,SalesOrderEndPoint,CreateDirectSalesEndPoint,RefundVoidSalesEndPoint",
                                                                    {myApi.BaseUrl.TrimEnd("/"c), "client", "pw", "auth/token", "sales/order", "sales/direct", "sales/refund"}))
            Dim strHeader As String = "AcALROVIKSalesItemTypeID,DocumentNo,AcLocationID,DocumentDate,AcTerminalID,TransStartTime,TransEndTime,Store,SalesCapture,SalesType,DeliveryType,StockLocation,DeliveryMemo,CustName,CustIC,CustContact,CustAddress,SalesTransDate,StorePosNum,StorePosTrans,TransDate,CashierID,TotalTender,RoundingAmt,ChangeAmt,StaffID,MemberNo,EarnPoints,BonusPoints,PosSalesType,Salesperson,Relationship,PatientName,PatientIC"
            Dim dtHeaders As DataTable = JobTestData.NewTable(strHeader)
            For Each strDocument As String In {"D1", "D2"}
                ' The two headers are the same except for DocumentNo and StorePosTrans.
                dtHeaders.Rows.Add("C1", strDocument, "L1", "2025-03-01", "T1", "2025-03-01 10:00:05", "2025-03-01 10:04:30", "ST1", "A", "S", "D", "L1", "", "Ann", "", "", "", "2025-03-01", "P1", strDocument, "2025-03-01", "U1", "21.20", "0", "0", "", "", "0", "0", "N", "", "", "", "")
            Next
            ' The key includes the parameter as the call text writes it, so only a call for sales
            ' item type C1 matches.
            myDb.Answer("pfGetAcACMMPOSSalesMReadyUpload @AcALROVIKSalesItemTypeID=C1", dtHeaders)
            ' The lines are listed with ItemNo 2 first and 1 second.
            Dim dtLines As DataTable = JobTestData.NewTable("ItemNo,SalesDetType,ItemCode,Barcode,QtySold,UnitSellBefDiscount,UnitSellAfterDisc,ExtSalesAmt,ExtNetSalesAmt,VatAmt,VatCode,VatRate,PrivilegeMember,PriceOverwrite,BatchNo,ExpiryDate",
                                                            {"2", "S", "I2", "B2", "1", 5.5D, 5.5D, 5.5D, 5.5D, "0", "V0", "0", "N", "N", "", "2026-01-31"},
                                                            {"1", "S", "I1", "B1", "2", 7.85D, 7.85D, 15.7D, 15.7D, "0", "V0", "0", "N", "N", "BT1", "2026-06-30"})
            Dim dtTenders As DataTable = JobTestData.NewTable("DocumentNo,ItemNo,PaymentType,PaymentAmt,VoucherNo,CreditCardNo,PaymentTransNo,MerchantCode,ApprovalCode,TerminalID,BankTransferNo,DeductedPoints,CouponNo",
                                                              {"D1", "1", "CASH", 21.2D, "", "", "", "", "", "", "", "", ""},
                                                              {"D2", "1", "CARD", 21.2D, "", "", "", "", "", "", "", "", ""})
            ' Every details call, for D1 and D2 alike, gets the same three result sets: the lines,
            ' an empty set, and the tenders of both documents. The checks below expect each order
            ' to carry only its own tender.
            myDb.Answer("pfGetAcACMMPOSSalesDetailsReadyUploadByDocumentNo", dtLines, JobTestData.NewTable("ItemNo"), dtTenders)
            Dim myManager As New ALROVIKTaskManager(JobTestData.NewConnection(myDb)) With {
                .AcCompanyID = "C1", .AcALROVIKProjectMID = "P1", .SyncBy = "PROCESS MANAGER", .SyncErrorLog = New StringBuilder,
                .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl}

            Assert.True(myManager.DoTask_UPLOAD_POS_SALES())

            ' One token for the run, sent on both orders.
            Dim myPosts As List(Of String) = myApi.Requests
            ' Count 1 means the token is fetched once for the run, not once per order.
            Assert.Equal(1, myPosts.Where(Function(r) r.StartsWith("POST /auth/token")).Count())
            ' myPosts(0) is the token request; its body is compared as parsed JSON rather than as
            ' text.
            Assert.Equal(JObject.Parse("{""username"":""client"",""password"":""pw""}"), JObject.Parse(JobHttpSink.BodyOf(myPosts(0))), JToken.EqualityComparer)
            Dim myOrders As List(Of String) = myPosts.Where(Function(r) r.StartsWith("POST /sales/order")).ToList()
            Assert.Equal(2, myOrders.Count)
            ' Every order carries the token from the token reply.
            Assert.All(myOrders, Sub(r) Assert.Contains("X-Auth-Token: TOKEN1", r))
            ' Lines in ItemNo order, an expiry date only with a batch, the order's own tender only.
            Dim myOrder As JToken = JObject.Parse(JobHttpSink.BodyOf(myOrders(0))).SelectToken("POSAdvanceSales[0]")
            Assert.Equal("D1", CStr(myOrder("storePosTrans")))
            Assert.Equal("10:00:05", CStr(myOrder("transStartTime")))
            ' The lines come out sorted by ItemNo, although they were given as 2 then 1.
            Assert.Equal({"I1", "I2"}, myOrder("salesDet").Select(Function(d) CStr(d("itemCode"))))
            Assert.Equal("7.85", CStr(myOrder("salesDet")(0)("unitSellBefDisc")))
            ' I1 has batch BT1 and keeps its expiry date. I2 has no batch, so its expiry goes out
            ' empty.
            Assert.Equal({"2026-06-30", ""}, myOrder("salesDet").Select(Function(d) CStr(d("expiryDate"))))
            Assert.Equal({"CASH"}, myOrder("tenderDet").Select(Function(t) CStr(t("paymentType"))))
            ' The amount goes out as a number. D2's CARD tender is left out of D1's order.
            Assert.Equal(21.2D, CDec(myOrder("tenderDet")(0)("paymentAmt")))
            Dim myStatus = myDb.Requests.Where(Function(r) r.StartsWith("pfAcACMMPOSSalesMUpdateSyncStatus")).ToList()
            Assert.Equal({"D1 SUCCESS", "D2 FAILED"}, myStatus.Select(Function(r) JobTestData.ValueOf(r, "DocumentNo") & " " & JobTestData.ValueOf(r, "SyncStatus")))
            ' The field message from D2's 400 reply starts the stored ResponseMessageID.
            Assert.StartsWith("Store not found", JobTestData.ValueOf(myStatus(1), "ResponseMessageID"))
        End Using
    End Sub

    <Fact>
    Public Sub AlrovikPointRedemptionUpload_WaitsForEachPost_AndRecordsAFailureWithOnlyGlobalMessages()
        Using myApi As New JobHttpSink(
                Function(r)
                    If r.Contains("/auth/token") Then Return Tuple.Create(200, "{""success"":true,""entity"":""TOKEN1""}")
                    ' This refusal carries only a globals list, with no fields list.
                    If r.Contains("""storePosTrans"":""D2""") Then Return Tuple.Create(400, "{""success"":false,""messages"":{""globals"":[{""id"":""g"",""message"":""Store closed""}]}}")
                    Return Tuple.Create(200, "{""success"":true,""entity"":""OK""}")
                End Function), myDb As New ScriptedDatabase()
            ' Only the token endpoint and the direct-sales endpoint are configured.
            myDb.Answer("FROM AcALROVIKStore", JobTestData.NewTable("BaseUrl,ClientID,ClientPassword,GetAccessTokenEndPoint,CreateDirectSalesEndPoint",
                                                                    {myApi.BaseUrl.TrimEnd("/"c), "client", "pw", "auth/token", "sales/direct"}))
            Dim dtHeaders As DataTable = JobTestData.NewTable("AcALROVIKSalesItemTypeID,DocumentNo,AcLocationID,DocumentDate,TransStartTime,TransEndTime,Store,SalesCapture,SalesType,DeliveryType,StockLocation,DeliveryMemo,CustName,CustContact,CustAddress,SalesTransDate,StorePosNum,StorePosTrans,TransDate,CashierID,TotalTender,RoundingAmt,ChangeAmt,StaffID,MemberNo,EarnPoints,BonusPoints,PosSalesType,Salesperson")
            For Each strDocument As String In {"D1", "D2"}
                dtHeaders.Rows.Add("C2", strDocument, "L1", "2025-03-01", "2025-03-01 10:00:05", "2025-03-01 10:04:30", "ST1", "A", "S", "D", "L1", "", "Ann", "", "", "2025-03-01", "P1", strDocument, "2025-03-01", "U1", "5.50", "0", "0", "", "M1", "0", "0", "N", "")
            Next
            myDb.Answer("pfGetAcALROVIKPointRedemptionMReadyUpload", dtHeaders)
            ' Each document gets two result sets: one line and an empty discount table.
            myDb.Answer("pfGetAcALROVIKPointRedemptionDetailsReadyUploadByDocumentNo",
                        JobTestData.NewTable("ItemNo,SalesDetType,ItemCode,Barcode,QtySold,UnitSellBefDiscount,UnitSellAfterDisc,ExtSalesAmt,ExtNetSalesAmt,VatAmt,VatCode,VatRate,PrivilegeMember,PriceOverwrite,BatchNo,ExpiryDate",
                                             {"1", "S", "I1", "B1", "1", 5.5D, 5.5D, 5.5D, 5.5D, "0", "V0", "0", "N", "N", "", ""}),
                        JobTestData.NewTable("AcALROVIKSalesDiscountTypeID,DocumentNo,ItemNo,ItemNoDiscount,DiscountType,DiscountAmount,DiscountTransNo,DiscountCouponNo,DiscountVoucherNo,PromoDesc,PromoRule"))
            Dim myManager As New ALROVIKTaskManager(JobTestData.NewConnection(myDb)) With {
                .AcCompanyID = "C1", .AcALROVIKProjectMID = "P1", .SyncBy = "PROCESS MANAGER", .SyncErrorLog = New StringBuilder,
                .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl}

            Assert.True(myManager.DoTask_UPLOAD_POINT_REDEMPTION())

            ' Both posts are done when the task returns, and the refused one has its FAILED row.
            Assert.Equal(2, myApi.Requests.Where(Function(r) r.StartsWith("POST /sales/direct")).Count())
            ' The status rows are read right after the task returns, so both exist only if the
            ' task waited for both posts.
            Dim myStatus = myDb.Requests.Where(Function(r) r.StartsWith("pfAcALROVIKPointRedemptionMUpdateSyncStatus")).ToList()
            Assert.Equal({"D1 SUCCESS", "D2 FAILED"}, myStatus.Select(Function(r) JobTestData.ValueOf(r, "DocumentNo") & " " & JobTestData.ValueOf(r, "SyncStatus")))
            ' With no field errors in the reply, the global message is expected in SyncLog.
            Assert.Contains("Store closed", JobTestData.ValueOf(myStatus(1), "SyncLog"))
        End Using
    End Sub

    <Fact>
    Public Sub AlrovikSalesRecon_AStoreWithoutASyncDate_DoesNotStopTheNextStore()
        Using myDb As New ScriptedDatabase()
            ' The only sync date is two days ago, passed as text.
            Dim strTwoDaysAgo As String = Date.Today.AddDays(-2).ToString("yyyy-MM-dd")
            ' S1's sync date is DBNull, so NewTable makes that column text. The URLs and
            ' credentials are empty; the test checks only which store's sync date moves.
            myDb.Answer("FROM AcALROVIKStore", JobTestData.NewTable("AcALROVIKStoreID,BaseUrl,ClientID,ClientPassword,GetAccessTokenEndPoint,SalesReconEndPoint,StoreCode,SalesReconSyncDate",
                                                                    {"S1", "", "", "", "", "", "ST1", DBNull.Value},
                                                                    {"S2", "", "", "", "", "", "ST2", strTwoDaysAgo}))
            Dim myManager As New ALROVIKTaskManager(JobTestData.NewConnection(myDb)) With {
                .AcCompanyID = "C1", .AcALROVIKProjectMID = "P1", .SyncBy = "PROCESS MANAGER", .SyncErrorLog = New StringBuilder,
                .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl}

            Assert.True(myManager.DoTask_REQUEST_SALES_RECON())

            ' S1 is skipped and logged; S2 still gets its two days up to yesterday.
            Dim myUpdates = myDb.Requests.Where(Function(r) r.Contains("UPDATE AcALROVIKStore SET SalesReconSyncDate")).ToList()
            ' Two updates for S2, one per day from two days ago up to yesterday, and none for S1.
            Assert.Equal({"S2", "S2"}, myUpdates.Select(Function(r) JobTestData.ValueOf(r, "StoreID")))
            ' Skipping S1 still marks the run Failed.
            Assert.Equal("Failed", JobTestData.ValueOf(myDb.Requests.Last(Function(r) r.StartsWith("pfSetAcALROVIKProjectTaskAsProcessLog")), "SyncStatus"))
        End Using
    End Sub

    <Fact>
    Public Sub MyWavePowerBILocationPush_PostsTheLocationsWithBasicAuth_LogsTheReply_AndRecordsARefusedUploadAsFailed()
        ' Interlocked is used because the handler runs on the sink's connection threads.
        Dim intCall As Integer = 0
        ' The first post gets 200 with status OK; every later post gets 400 with status ERROR.
        Using myApi As New JobHttpSink(Function(r) If(Interlocked.Increment(intCall) = 1, Tuple.Create(200, "{""status"":""OK"",""message"":""1 row""}"), Tuple.Create(400, "{""status"":""ERROR""}"))), myDb As New ScriptedDatabase()
            ' Latitude and Longitude are decimals. OpeningDate is DBNull, so its column becomes
            ' text.
            Dim dtLocations As DataTable = JobTestData.NewTable("AcLocationID,AcCompanyID,AcLocationDesc,CreateDate,EditDate,Stamp,IsActive,Latitude,Longitude,OpeningDate",
                                                                {"L1", "C1", "Main", "2025-01-02", "2025-02-03", "1", "Y", 3.139D, 101.687D, DBNull.Value})
            ' The rest of the location columns are added as text and stay DBNull in the one row.
            For Each strColumn As String In ("Address1,Address2,Address3,Address4,Phone1,Phone2,Fax,Contact1,Contact2,Attention,CreateBy,EditBy,AcLocationZoneID,AcLocationRegionID,AcLocationAreaID,AcLocationSizeID,AcLocationLevelID,AcLocationStateID,AcLocationCountryID,MobileNo1,MobileNo2,AreaManager,BranchManager,LocationGPSUrl,LocationCompanyName,LocationRegistrationNo,LocationTaxGstRegistrationNo,LocationTaxSVTRegistrationNo,LocationTaxSLTRegistrationNo,POSReceiptText01,POSReceiptText02,POSReceiptText03," &
                                             "LocationExtraRemark1,LocationExtraRemark2,LocationExtraRemark3,LocationExtraRemark4,LocationExtraRemark5,LocationExtraRemark6,LocationExtraRemark7,LocationExtraRemark8,LocationExtraRemark9,LocationExtraRemark10,ClosingDate").Split(","c)
                dtLocations.Columns.Add(strColumn, GetType(String))
            Next
            ' Two columns per weekday, From and To, fourteen in all.
            For Each strDay As String In {"Mon", "Tue", "Wed", "Thu", "Fri", "Sat", "Sun"}
                dtLocations.Columns.Add("BusinessHour" & strDay & "From", GetType(String))
                dtLocations.Columns.Add("BusinessHour" & strDay & "To", GetType(String))
            Next
            myDb.Answer("pfSyncMyWaveAcLocationSelect", dtLocations)
            ' The last sync time answered here is expected back as the LastSyncDate parameter of
            ' the location select.
            myDb.Answer("pfGetAcMyWavePowerBIProjectTaskAsLastSyncDateByID", JobTestData.NewTable("LastSyncDate", {New Date(2025, 3, 1, 10, 0, 0)}))
            Dim myManager As New MyWavePowerBITaskManager(JobTestData.NewConnection(myDb)) With {
                .AcCompanyID = "C1", .AcMyWavePowerBIProjectMID = "P1", .AcMyWavePowerBIStoreID = "S1", .SyncBy = "PROCESS MANAGER", .SyncErrorLog = New StringBuilder,
                .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl}
            With myManager.MyMyWavePowerBI_API_Credentials
                .Username = "user"
                .Password_Encrypted = "pw"
                .CompanyUUID = "UUID-1"
                ' Host is the sink's host and port; APIEndPoint is the full URL of the location
                ' endpoint.
                .Host = New Uri(myApi.BaseUrl).Authority
                .APIEndPoint = myApi.BaseUrl & "finance/location"
            End With

            Assert.True(myManager.DoTask_MYWAVE_POWERBI_FINANCE_ACLOCATION())

            Dim strPost As String = myApi.Requests.Single()
            Assert.StartsWith("POST /finance/location", strPost)
            ' The expected Authorization value is fixed for the credentials set above.
            Assert.Contains("Authorization: Basic dXNlcjpwdw==", strPost)
            Assert.Contains("Company-Uuid: UUID-1", strPost)
            ' After an earlier sync the changes since then are sent as updates.
            Dim myBody As JObject = JObject.Parse(JobHttpSink.BodyOf(strPost))
            ' With a last sync date present, the action is expected to be UPDATE.
            Assert.Equal("UPDATE", CStr(myBody("Action")))
            Assert.Equal("L1", CStr(myBody.SelectToken("data[0].AcLocationID")))
            ' 3.139 went out of ScriptedDatabase as 31390 at scale 4 and is expected in the body
            ' unchanged.
            Assert.Equal(3.139D, CDec(myBody.SelectToken("data[0].Latitude")))
            ' A DBNull OpeningDate is expected in the body as the fixed date in the assertion, not
            ' as null.
            Assert.Equal(New Date(1899, 1, 1), CDate(myBody.SelectToken("data[0].OpeningDate")))
            ' The time survives a round trip. DoAddTable sends 10:00:00 as 36,000,000 ms x 0.3 =
            ' 10,800,000, and DoFormatValue divides by 0.3 to write 10:00:00 into the call text.
            Assert.Equal("2025-03-01 10:00:00", JobTestData.ValueOf(myDb.Requests.Single(Function(r) r.StartsWith("pfSyncMyWaveAcLocationSelect")), "LastSyncDate"))
            Dim strLog As String = myDb.Requests.Single(Function(r) r.Contains("pfAcMyWavePowerBIProjectTaskLogMAddNewUpdateExists"))
            ' The reply's status appears in the log call text with a space after the colon.
            Assert.Contains("""status"": ""OK""", strLog)

            ' A refused upload is recorded as failed; the log takes the reply's fields and the record count.
            Assert.True(myManager.DoTask_MYWAVE_POWERBI_FINANCE_ACLOCATION())
            Dim myLogs = myDb.Requests.Where(Function(r) r.Contains("pfAcMyWavePowerBIProjectTaskLogMAddNewUpdateExists")).ToList()
            ' First run: success Y, code OK, message "1 row", batch 1. Second run: N with an empty
            ' code and message, and again batch 1.
            Assert.Equal({"Y OK 1 row 1", "N   1"}, myLogs.Select(Function(r) String.Join(" ", {"ProcessIsSuccess", "ResponseStatusCode", "ResponseStatusMessage", "ProcessBatchSeq"}.Select(Function(n) JobTestData.ValueOf(r, n)))))
            ' One process-log status per run, in run order.
            Assert.Equal({"Success", "Failed"}, myDb.Requests.Where(Function(r) r.StartsWith("pfSetAcMyWavePowerBIProjectTaskAsProcessLog")).Select(Function(r) JobTestData.ValueOf(r, "SyncStatus")))
        End Using
    End Sub

    <Fact>
    Public Sub BiEtlProject_RunsEachProjectsTasksInSequence_AndGoesOnAfterAFailedTask()
        ' The processor supplies the task-queue table whose row the sync manager is built from.
        Using myDb As New ScriptedDatabase(), myProcessor As New SmartTaskProcessor()
            ' Its timer is disabled so it does not start queued work of its own during the test.
            myProcessor.tmrTaskExecutor.Enabled = False
            Dim strColumns As String = "AcCompanyID,AcBIETLProjectMID,AcBIETLTaskMID,AcBIETLProjectTaskAsID,TaskSQL,TaskRemark,AcBIETLTaskMDesc,ItemDisplaySeq"
            ' Each key matches by the project parameter in the call text. P1's rows arrive in
            ' display order 3, 1, 2, as decimals.
            myDb.Answer("@AcBIETLProjectMID=P1", JobTestData.NewTable(strColumns, {"C1", "P1", "T3", "A3", "EXEC etl_three", "", "Three", 3D}, {"C1", "P1", "T1", "A1", "EXEC etl_one", "", "One", 1D}, {"C1", "P1", "T2", "A2", "EXEC etl_two", "", "Two", 2D}))
            myDb.Answer("@AcBIETLProjectMID=P2", JobTestData.NewTable(strColumns, {"C1", "P2", "T9", "A9", "EXEC etl_nine", "", "Nine", 1D}))
            ' The EXEC of etl_two gets error 50000 with this message.
            myDb.Fail("EXEC etl_two", "Invalid object name 'stage_two'.")
            ' NewRow gives a row with the queue table's columns; only the connection string is
            ' filled in.
            Dim drQueue As DataRow = myProcessor.dsTaskQueue.Tables("TaskQueue").NewRow()
            drQueue("DBConnectionString") = myDb.ConnectionString
            ' CustomScripts lists the projects to run, separated by a semicolon and a space.
            Dim mySync As New SmartSyncManager(drQueue) With {
                .CustomScripts = "P1; P2", .SyncErrorLog = New StringBuilder, .mmProcessLog = New DevExpress.XtraEditors.MemoEdit,
                .pbarMaster = New DevExpress.XtraEditors.ProgressBarControl, .lblProgress = New DevExpress.XtraEditors.LabelControl}

            Assert.True(mySync.DoProcess_BI_ETL_PROJECT())

            ' Display order within a project, each project's tasks once; the failure stops only its task.
            Dim myRequests As List(Of String) = myDb.Requests
            ' Expected order: P1's tasks sorted by ItemDisplaySeq, then P2. Each task runs once,
            ' and etl_three still runs after etl_two fails.
            Assert.Equal({"EXEC etl_one", "EXEC etl_two", "EXEC etl_three", "EXEC etl_nine"}, myRequests.Where(Function(r) r.StartsWith("EXEC etl_")))
            ' Each task's PROCESSING status call is filtered out, leaving only the final status
            ' per task.
            Dim myFinal = myRequests.Where(Function(r) r.Contains("pfSetAcBIETLProjectTaskAsProcessLog") AndAlso Not r.Contains("@SyncStatus=PROCESSING")).ToList()
            Assert.Equal({"T1 SUCCESS", "T2 FAILED", "T3 SUCCESS", "T9 SUCCESS"}, myFinal.Select(Function(r) JobTestData.ValueOf(r, "AcBIETLTaskMID") & " " & JobTestData.ValueOf(r, "SyncStatus")))
            Dim myLogs = myRequests.Where(Function(r) r.Contains("pfAcBIETLProjectTaskLogMAddNewUpdateExists")).ToList()
            ' The batch sequence restarts at 1 for the second project.
            Assert.Equal({"1", "2", "3", "1"}, myLogs.Select(Function(r) JobTestData.ValueOf(r, "ProcessBatchSeq")))
            Assert.StartsWith("FAILED: Invalid object name 'stage_two'.", JobTestData.ValueOf(myLogs(1), "RecordLog"))
            ' The failed task is logged with zero records processed.
            Assert.Equal("0", JobTestData.ValueOf(myLogs(1), "RecordProcessed"))
            Assert.Contains("Invalid object name 'stage_two'.", mySync.SyncErrorLog.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub WmsCreditNoteImport_MovesAFileWithAWordForAQuantityToError_AndStillPostsTheNextFile()
        Using myDb As New ScriptedDatabase()
            myDb.Answer("FROM AcCusCreditNoteM", JobTestData.NewTable("Result"))
            For Each strFound As String In {"FROM AcWMSBCSLocation", "FROM AcCusSalesOrderM", "FROM AcStockCompany", "SELECT 1 AS Result FROM AcCusSalesOrderD"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            Dim strImport As String = JobTestData.NewFolder()
            File.WriteAllLines(strImport & "A0001.grn", {"ECOMMRTN;N;RN001;PO001;SO001;WH1;CO1;20250301101500;1;SKU1;Item one;2;PCS;12.50;0;25.00"})
            ' The same line as A0001, except that "two" stands in the quantity field.
            File.WriteAllLines(strImport & "A0002.grn", {"ECOMMRTN;N;RN002;PO001;SO001;WH1;CO1;20250301101500;1;SKU1;Item one;two;PCS;12.50;0;25.00"})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_CUSTOMER_CREDIT_NOTE())

            Assert.True(File.Exists(strImport & "Error\A0002.grn"))
            Assert.True(File.Exists(strImport & "Processed\A0001.grn"))
            Assert.Contains(myDb.Requests, Function(r) r.Contains("pfPostCusCreditNote 'RN001'"))
            Assert.DoesNotContain(myDb.Requests, Function(r) r.Contains("RN002") AndAlso r.Contains("ImportCusCreditNote"))
            ' One failed file marks the run Failed.
            Assert.Equal("Failed", JobTestData.ValueOf(myDb.Requests.Last(Function(r) r.StartsWith("pfSetAcWMSBCSProjectTaskAsProcessLog")), "SyncStatus"))
        End Using
    End Sub

    <Fact>
    Public Sub WmsZalvenixTransferImport_MovesAWordForAQuantityAndAShortRecordToError_AndStillPostsTheGoodFile()
        Using myDb As New ScriptedDatabase()
            myDb.Answer("FROM AcStockTransferM", JobTestData.NewTable("Result"))
            myDb.Answer("ISNULL(ItemUnitPrice,0)", JobTestData.NewTable("ItemUnitPrice", {3D}))
            For Each strFound As String In {"FROM AcWMSBCSLocation", "FROM AcLocation", "FROM AcStockTransitM", "FROM AcStockTransitD", "FROM AcStockCompany"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            Dim fnLine As Func(Of String, String, String) = Function(d, q) String.Format("TRANSFER;N;{0};WH1;CO1;20250301101500;;WH2;LOC2;1;SKU1;Item one;{1};PCS", d, q)
            Dim strImport As String = JobTestData.NewFolder()
            File.WriteAllLines(strImport & "A0001.zalvenix", {fnLine("TF001", "2")})
            File.WriteAllLines(strImport & "A0002.zalvenix", {fnLine("TF002", "two")})
            ' Only five fields.
            File.WriteAllLines(strImport & "A0003.zalvenix", {"TRANSFER;N;TF003;WH1;CO1"})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_STOCK_TRANSFER_ZALVENIX())

            Assert.True(File.Exists(strImport & "Processed\A0001.zalvenix"))
            Assert.True(File.Exists(strImport & "Error\A0002.zalvenix"))
            Assert.True(File.Exists(strImport & "Error\A0003.zalvenix"))
            Dim myRequests As List(Of String) = myDb.Requests
            Assert.Contains(myRequests, Function(r) r.Contains("pfPostStockTransfer 'TF001'"))
            ' Neither bad file's document reached the import procedure.
            Assert.DoesNotContain(myRequests, Function(r) r.Contains("ImportStockTransfer") AndAlso (r.Contains("TF002") OrElse r.Contains("TF003")))
            ' The short file is reported with its field count, 5.
            Assert.Contains("Incorrect number of fields: 5", myManager.SyncErrorLog.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub WmsIbtcTransitImport_TotalsEveryLineOfAFile_AndRejectsALineOfAnotherDocument()
        Using myDb As New ScriptedDatabase()
            myDb.Answer("FROM AcStockTransitM", JobTestData.NewTable("Result"))
            myDb.Answer("FROM AcCompanySystemSetting", JobTestData.NewTable("AcLocationIDTransit", {"TRN"}))
            myDb.Answer("SELECT StockCost FROM AcStockCompany", JobTestData.NewTable("StockCost", {2D}))
            myDb.Answer("SELECT StockPrice1 FROM AcStockCompany", JobTestData.NewTable("StockPrice1", {3D}))
            For Each strFound As String In {"FROM AcWMSBCSLocation", "FROM AcLocation", "FROM AcStockCompany"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            ' d is the document number, i the line number and q the quantity.
            Dim fnLine As Func(Of String, String, String, String) = Function(d, i, q) String.Format("TRANSIT;N;{0};H001;CO1;20250301101500;WH1;LOC2;;{1};SKU1;Item one;{2};PCS;;;;;", d, i, q)
            Dim strImport As String = JobTestData.NewFolder()
            ' Two lines of one document, with quantities 4 and 3.
            File.WriteAllLines(strImport & "A0001.ibtc", {fnLine("TS001", "1", "4"), fnLine("TS001", "2", "3")})
            ' One file holding lines for two documents, TS002 and TS003.
            File.WriteAllLines(strImport & "A0002.ibtc", {fnLine("TS002", "1", "1"), fnLine("TS003", "2", "1")})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_STOCK_TRANSIT_IBTC())

            ' Cost 2 and price 3 a unit over 4 + 3 units.
            Dim strMaster As String = myDb.Requests.Single(Function(r) r.StartsWith("pfWMSBCSImportStockTransitM") AndAlso JobTestData.ValueOf(r, "DocumentNo") = "TS001")
            ' Totals cover every line of the file: cost 2 x (4 + 3) = 14.00 and price 3 x 7 =
            ' 21.00. Totals of the first line alone would give 8.00 and 12.00.
            Assert.Equal("14.00 21.00", JobTestData.ValueOf(strMaster, "TotalCost") & " " & JobTestData.ValueOf(strMaster, "TotalPrice"))
            Assert.True(File.Exists(strImport & "Processed\A0001.ibtc"))
            Assert.True(File.Exists(strImport & "Error\A0002.ibtc"))
            ' The message names TS003, the document number that differs from the file's first
            ' line.
            Assert.Contains("Incorrect Document No: TS003", myManager.SyncErrorLog.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub WmsDeliveryOrderImport_MovesAShortLineToError_AndStillPostsTheNextFile()
        Using myDb As New ScriptedDatabase()
            myDb.Answer("FROM AcCusDeliveryOrderM", JobTestData.NewTable("Result"))
            myDb.Answer("AS AcCustomerID FROM AcCusSalesOrderM", JobTestData.NewTable("AcCustomerID", {"CUS1"}))
            For Each strFound As String In {"FROM AcCusSalesOrderMatchH", "FROM AcCusSalesOrderM", "FROM AcWMSBCSLocation", "FROM AcStockCompany", "SELECT 1 AS Result FROM AcCusSalesOrderD"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            Dim strImport As String = JobTestData.NewFolder()
            ' Seven fields, ending after the timestamp.
            File.WriteAllLines(strImport & "A0001.do", {"DO;ECOM;DO001;SO001;WH1;CO1;20250301101500"})
            File.WriteAllLines(strImport & "A0002.do", {"DO;ECOM;DO002;SO001;WH1;CO1;20250301101500;ST1;Shop one;;;;;;;1;SKU1;Item one;2;PCS;"})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_CUSTOMER_DO_INV())

            Assert.True(File.Exists(strImport & "Error\A0001.do"))
            Assert.True(File.Exists(strImport & "Processed\A0002.do"))
            ' The good DO002 file ends in an invoice post.
            Assert.Contains(myDb.Requests, Function(r) r.Contains("pfPostCusInvoice 'DO002'"))
            Assert.Contains("Incorrect number of fields: 7", myManager.SyncErrorLog.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub WmsImports_MoveAShortLineOrAWordForAQuantityToError_InsteadOfStoppingTheRun()
        Using myDb As New ScriptedDatabase()
            myDb.Answer("FROM AcStockTransitM", JobTestData.NewTable("Result"))
            myDb.Answer("FROM AcCompanySystemSetting", JobTestData.NewTable("AcLocationIDTransit", {"TRN"}))
            myDb.Answer("AS AcLocationID FROM AcSupPurchaseOrderReqM", JobTestData.NewTable("AcLocationID", {"LOC1"}))
            myDb.Answer("FROM AcStockTransferM", JobTestData.NewTable("Result"))
            myDb.Answer("FROM AcCusDeliveryOrderM", JobTestData.NewTable("Result"))
            For Each strFound As String In {"FROM AcWMSBCSLocation", "FROM AcLocation", "AcSupPurchaseOrderReq", "SELECT 1 AS Result FROM AcStockCompany", "FROM AcWMSBCSGoodsIssueMappingM"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.IsImportFileByWMSCompanyCode = "N"
            ' fnImport gives each job a fresh folder holding A0001 (the given line) and A0002 (a
            ' five-field transit line). It runs the job, checks that both files went to Error, and
            ' returns the manager's log text so far.
            Dim fnImport As Func(Of String, String, Func(Of Boolean), String) = Function(paramExt, paramLine, paramJob)
                                                                                     myManager.ImportPath = JobTestData.NewFolder()
                                                                                     File.WriteAllLines(myManager.ImportPath & "A0001" & paramExt, {paramLine})
                                                                                     ' Five fields: TRANSIT;N;TS009;H001;CO1.
                                                                                     File.WriteAllLines(myManager.ImportPath & "A0002" & paramExt, {"TRANSIT;N;TS009;H001;CO1"})
                                                                                     Assert.True(paramJob())
                                                                                     Assert.True(File.Exists(myManager.ImportPath & "Error\A0001" & paramExt), paramExt)
                                                                                     Assert.True(File.Exists(myManager.ImportPath & "Error\A0002" & paramExt), paramExt)
                                                                                     ' SyncErrorLog is not cleared between calls, so the
                                                                                     ' second and third strings returned also hold the
                                                                                     ' earlier runs' messages.
                                                                                     Return myManager.SyncErrorLog.ToString
                                                                                 End Function

            ' The three imports run in order while the array is built, before the loop checks any
            ' log.
            For Each strLog As String In {fnImport(".ibtc", "TRANSIT;N;TS001;H001;CO1;20250301101500;WH1;LOC2;;1;SKU1;Item one;two;PCS;;;;;", AddressOf myManager.DoTask_IMP_STOCK_TRANSIT_IBTC),
                                          fnImport(".gi", "TRANSIT;N;TS002;PR001;WH1;CO1;20250301101500;WH1;LOC2;1;SKU1;Item one;two;PCS;;;;;", AddressOf myManager.DoTask_IMP_STOCK_TRANSIT_PR),
                                          fnImport(".zalvenix", "TRANSIT;N;TS003;WH1;CO1;20250301101500;;LOC1;WH2;1;SKU1;Item one;two;PCS", AddressOf myManager.DoTask_IMP_STOCK_TRANSIT_ZALVENIX)}
                Assert.Contains("Incorrect number of fields: 5", strLog)
                Assert.Contains("Incorrect line format", strLog)
            Next

            ' A WLT transfer and an interco delivery order with a word for a quantity.
            myManager.ImportPath = JobTestData.NewFolder()
            File.WriteAllLines(myManager.ImportPath & "A0001.wlt", {"TRANSFER;N;TF002;WH1;CO1;20250301101500;WH2;WH3;;SKU1;Item one;two;PCS"})
            ' An interco delivery-order line with SUBDB in field 15 and "two" as its quantity.
            File.WriteAllLines(myManager.ImportPath & "A0002.gi", {"DO;N;DO002;PR001;WH1;CO1;20250301101500;WH1;ST1;1;SKU1;Item one;two;PCS;SUBDB;;;;"})
            ' Cleared before each of the two runs, so each Incorrect Quantity check sees only its
            ' own task's text.
            myManager.SyncErrorLog.Clear()
            Assert.True(myManager.DoTask_IMP_STOCK_TRANSFER_WLT())
            Assert.Contains("Incorrect Quantity: two", myManager.SyncErrorLog.ToString)
            myManager.SyncErrorLog.Clear()
            Assert.True(myManager.DoTask_IMP_CUSTOMER_DO_INTERCO())
            Assert.Contains("Incorrect Quantity: two", myManager.SyncErrorLog.ToString)
            Assert.True(File.Exists(myManager.ImportPath & "Error\A0001.wlt"))
            Assert.True(File.Exists(myManager.ImportPath & "Error\A0002.gi"))
        End Using
    End Sub

    <Fact>
    Public Sub WmsTransitAndDeliveryOrderImports_MoveAFileWhoseLaterLineIsOfAnotherTypeToError_InsteadOfPostingTheLinesBeforeIt()
        Using myDb As New ScriptedDatabase()
            myDb.Answer("FROM AcStockTransitM", JobTestData.NewTable("Result"))
            myDb.Answer("FROM AcCusDeliveryOrderM", JobTestData.NewTable("Result"))
            myDb.Answer("FROM AcCompanySystemSetting", JobTestData.NewTable("AcLocationIDTransit", {"TRN"}))
            myDb.Answer("AS AcLocationID FROM AcSupPurchaseOrderReqM", JobTestData.NewTable("AcLocationID", {"LOC1"}))
            myDb.Answer("AS AcCustomerID FROM AcCusSalesOrderM", JobTestData.NewTable("AcCustomerID", {"CUS1"}))
            For Each strFound As String In {"FROM AcWMSBCSLocation", "FROM AcLocation", "SELECT 1 AS Result FROM AcStockCompany", "AcSupPurchaseOrderReq",
                                            "FROM AcWMSBCSGoodsIssueMappingM", "FROM AcCusSalesOrderMatchH", "FROM AcCusSalesOrderM", "SELECT 1 AS Result FROM AcCusSalesOrderD"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.IsImportFileByWMSCompanyCode = "N"
            ' Writes one file with a good line followed by paramOther, runs the job, checks that
            ' the file went to Error, and returns the log.
            Dim fnImport As Func(Of String, String, String, Func(Of Boolean), String) = Function(paramFile, paramLine, paramOther, paramJob)
                                                                                             myManager.ImportPath = JobTestData.NewFolder()
                                                                                             File.WriteAllLines(myManager.ImportPath & paramFile, {paramLine, paramOther})
                                                                                             Assert.True(paramJob())
                                                                                             Assert.True(File.Exists(myManager.ImportPath & "Error\" & paramFile), paramFile)
                                                                                             Return myManager.SyncErrorLog.ToString
                                                                                         End Function
            Dim strIbtc As String = "TRANSIT;N;TS001;H001;CO1;20250301101500;WH1;LOC2;;1;SKU1;Item one;2;PCS;;;;;"
            Dim strPr As String = "TRANSIT;N;TS002;PR001;WH1;CO1;20250301101500;WH1;LOC2;1;SKU1;Item one;2;PCS;;;;;"
            Dim strZalvenix As String = "TRANSIT;N;TS003;WH1;CO1;20250301101500;;LOC1;WH2;1;SKU1;Item one;2;PCS"
            Dim strDoInv As String = "DO;ECOM;DO001;SO001;WH1;CO1;20250301101500;ST1;Shop one;;;;;;;1;SKU1;Item one;2;PCS;"
            Dim strDoInterco As String = "DO;N;DO002;PR001;WH1;CO1;20250301101500;WH1;ST1;1;SKU1;Item one;2;PCS;SUBDB;;;;"

            ' Replace turns the leading TRANSIT field into RECEIPT.
            Assert.Contains("Incorrect Document Type: RECEIPT", fnImport("A0001.ibtc", strIbtc, strIbtc.Replace("TRANSIT;", "RECEIPT;"), AddressOf myManager.DoTask_IMP_STOCK_TRANSIT_IBTC))
            Assert.Contains("Incorrect Document Type: RECEIPT", fnImport("A0001.gi", strPr, strPr.Replace("TRANSIT;", "RECEIPT;"), AddressOf myManager.DoTask_IMP_STOCK_TRANSIT_PR))
            Assert.Contains("Incorrect Document Type: RECEIPT", fnImport("A0001.zalvenix", strZalvenix, strZalvenix.Replace("TRANSIT;", "RECEIPT;"), AddressOf myManager.DoTask_IMP_STOCK_TRANSIT_ZALVENIX))
            ' For the delivery-order job the changed field is the second, ECOM becoming B2B.
            Assert.Contains("Incorrect Order Type: B2B", fnImport("A0001.do", strDoInv, strDoInv.Replace(";ECOM;", ";B2B;"), AddressOf myManager.DoTask_IMP_CUSTOMER_DO_INV))
            ' Replace changes every "DO;" in the line, but only the first field contains it here.
            Assert.Contains("Incorrect Document Type: RT", fnImport("A0001.gi", strDoInterco, strDoInterco.Replace("DO;", "RT;"), AddressOf myManager.DoTask_IMP_CUSTOMER_DO_INTERCO))
            ' No post of any kind was made, so none of the good first lines was posted.
            Assert.DoesNotContain(myDb.Requests, Function(r) r.Contains("pfPost"))
        End Using
    End Sub

    <Fact>
    Public Sub WmsIntercoDeliveryOrderImport_LeavesAFileWhoseRequisitionMatchFailsInTheImportFolder_InsteadOfMovingItToProcessed()
        Using myDb As New ScriptedDatabase()
            myDb.Answer("FROM AcCusDeliveryOrderM", JobTestData.NewTable("Result"))
            ' The requisition-match lookup gets no rows.
            myDb.Answer("..AcSupPurchaseOrderReqMatchD", JobTestData.NewTable("Result"))
            ' Saving the document match fails with this message.
            myDb.Fail("pfWMSBCSDocumentMatchDAddNewUpdateExists", "The requisition is locked.")
            For Each strFound As String In {"FROM AcWMSBCSLocation", "FROM AcLocation", "AcSupPurchaseOrderReq", "SELECT 1 AS Result FROM AcStockCompany", "FROM AcWMSBCSGoodsIssueMappingM"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            Dim strImport As String = JobTestData.NewFolder()
            File.WriteAllLines(strImport & "A0001.gi", {"DO;N;DO001;PR001;WH1;CO1;20250301101500;WH1;ST1;1;SKU1;Item one;2;PCS;SUBDB;;;;"})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            ' The task returns False here, unlike the file-level rejections in the other tests,
            ' which return True.
            Assert.False(myManager.DoTask_IMP_CUSTOMER_DO_INTERCO())

            ' The invoice was posted before the match save failed.
            Assert.Contains(myDb.Requests, Function(r) r.Contains("pfPostCusInvoice 'DO001'"))
            ' The file stays in the import folder, so a later run sees it again.
            Assert.True(File.Exists(strImport & "A0001.gi"))
            Assert.False(File.Exists(strImport & "Processed\A0001.gi"))
            Assert.Contains("The requisition is locked.", myManager.SyncErrorLog.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub WmsDeliveryOrderImport_RejectsAWordForAQuantity_AndTwoLinesShippingMoreThanTheirOrderLineHolds()
        Using myDb As New ScriptedDatabase()
            ' The sales order line has 3 open: 2 passes, 2 + 2 does not.
            myDb.Answer("FROM AcCusSalesOrderMatchH&&BalanceQuantity >= 4", JobTestData.NewTable("Result"))
            ' This rule must stay after the BalanceQuantity >= 4 rule: it matches every query that
            ' rule matches and would hide it if listed first.
            myDb.Answer("FROM AcCusSalesOrderMatchH", JobTestData.NewTable("Result", {1}))
            myDb.Answer("FROM AcCusDeliveryOrderM", JobTestData.NewTable("Result"))
            myDb.Answer("AS AcCustomerID FROM AcCusSalesOrderM", JobTestData.NewTable("AcCustomerID", {"CUS1"}))
            For Each strFound As String In {"FROM AcCusSalesOrderM", "FROM AcWMSBCSLocation", "FROM AcStockCompany", "SELECT 1 AS Result FROM AcCusSalesOrderD"}
                myDb.Answer(strFound, JobTestData.NewTable("Result", {1}))
            Next
            ' d is the document number and q the quantity.
            Dim fnLine As Func(Of String, String, String) = Function(d, q) String.Format("DO;ECOM;{0};SO001;WH1;CO1;20250301101500;ST1;Shop one;;;;;;;1;SKU1;Item one;{1};PCS;", d, q)
            Dim strImport As String = JobTestData.NewFolder()
            File.WriteAllLines(strImport & "A0001.do", {fnLine("DO001", "two")})
            ' Two lines against the same order line. The first asks for a balance of at least 2
            ' and gets the one-row rule. The second asks for 2 + 2 = 4 and gets the empty rule, so
            ' the file is rejected.
            File.WriteAllLines(strImport & "A0002.do", {fnLine("DO002", "2"), fnLine("DO002", "2")})
            ' A single line of 2 fits within the 3 open.
            File.WriteAllLines(strImport & "A0003.do", {fnLine("DO003", "2")})
            Dim myManager As WMSBCSTaskManager = NewManager(myDb)
            myManager.ImportPath = strImport
            myManager.IsImportFileByWMSCompanyCode = "N"

            Assert.True(myManager.DoTask_IMP_CUSTOMER_DO_INV())

            Assert.True(File.Exists(strImport & "Error\A0001.do"))
            Assert.True(File.Exists(strImport & "Error\A0002.do"))
            Assert.True(File.Exists(strImport & "Processed\A0003.do"))
            Dim myRequests As List(Of String) = myDb.Requests
            Assert.Contains(myRequests, Function(r) r.Contains("pfPostCusInvoice 'DO003'"))
            ' Neither rejected document is posted as a delivery order, while DO003 is posted as an
            ' invoice.
            Assert.DoesNotContain(myRequests, Function(r) r.Contains("pfPostCusDeliveryOrder 'DO001'") OrElse r.Contains("pfPostCusDeliveryOrder 'DO002'"))
            Assert.Contains("Incorrect Quantity: two", myManager.SyncErrorLog.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub WmsBalanceCheckScript_WritesADecimalQuantityWithAPoint_UnderACommaCulture()
        ' The thread's culture is saved and restored in Finally, so the change does not outlive
        ' this test on the thread.
        Dim myCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            ' German culture writes decimals with a comma, so 10.5 would come out as 10,5 if the
            ' script followed the thread culture.
            Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
            ' The assertion expects GenerateScript to replace the @BalanceQuantity#n marker with
            ' the parameter's value.
            Dim myScript As New SymeTra("SELECT 1 AS Result FROM AcCusSalesOrderMatchH WHERE BalanceQuantity >= @BalanceQuantity#n")
            myScript.SetParameter("BalanceQuantity", 10.5D)

            ' The number must keep its point under de-DE, as in literal keys like "BalanceQuantity
            ' >= 4" that rules match against.
            Assert.Equal("SELECT 1 AS Result FROM AcCusSalesOrderMatchH WHERE BalanceQuantity >= 10.5", myScript.GenerateScript(False))
        Finally
            Thread.CurrentThread.CurrentCulture = myCulture
        End Try
    End Sub

End Class

''' <summary>
''' Data and folders for the job tests, shared by the WMS/partner and the e-mail/e-invoice tests.
''' </summary>
Friend Module JobTestData

    ''' <summary>
    ''' A table of the comma-separated columns and the rows given; a column takes the type of its
    ''' first value (text when there are no rows or the value is DBNull).
    ''' </summary>
    Public Function NewTable(paramColumns As String, ParamArray paramRows As Object()()) As DataTable
        Dim dtTable As New DataTable
        ' Column names are split on commas only, so any space would become part of a name.
        Dim strColumns As String() = paramColumns.Split(","c)
        For intColumn As Integer = 0 To strColumns.Length - 1
            Dim myType As Type = GetType(String)
            ' The type comes from the first row only, so later rows must fit it. For example, {1}
            ' gives an Integer column, 2D a Decimal column, and DBNull or no rows a String column.
            If paramRows.Length > 0 AndAlso paramRows(0)(intColumn) IsNot DBNull.Value Then myType = paramRows(0)(intColumn).GetType()
            dtTable.Columns.Add(strColumns(intColumn), myType)
        Next
        For Each myRow As Object() In paramRows
            ' Each array supplies the row's values in column order.
            dtTable.Rows.Add(myRow)
        Next
        Return dtTable
    End Function

    Public Function NewConnection(paramDb As ScriptedDatabase) As AcDBConnection
        ' The connection ID is always C1; the connection string points at the scripted server.
        Return New AcDBConnection With {.AcDBConnectionID = "C1", .DBConnectionString = paramDb.ConnectionString}
    End Function

    ''' <summary>
    ''' A new empty folder, its path ending with the separator.
    ''' </summary>
    Public Function NewFolder() As String
        ' A GUID without dashes keeps every folder unique across tests and runs.
        Dim strFolder As String = Path.Combine(Path.GetTempPath(), "ValbeRo-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(strFolder)
        ' The trailing separator lets callers append file names directly, as in strImport &
        ' "A0001.grn".
        Return strFolder & Path.DirectorySeparatorChar
    End Function

    ''' <summary>
    ''' Removes what a job wrote under the program's folder (Application.StartupPath & "\" &
    ''' paramFolder), also where the backslashes stayed part of the names (Mono without MONO_IOMAP).
    ''' </summary>
    Public Sub DoDeleteOutput(paramFolder As String)
        Dim strFolder As String = Application.StartupPath & "\" & paramFolder
        If Directory.Exists(strFolder) Then Directory.Delete(strFolder, True)
        ' Then every entry in the parent folder whose name starts with the folder's last part is
        ' removed too, file or folder.
        For Each strEntry As String In Directory.GetFileSystemEntries(Path.GetDirectoryName(strFolder)).Where(Function(e) Path.GetFileName(e).StartsWith(Path.GetFileName(strFolder), StringComparison.Ordinal))
            If Directory.Exists(strEntry) Then Directory.Delete(strEntry, True) Else File.Delete(strEntry)
        Next
    End Sub

    ''' <summary>
    ''' A loopback port that nothing listens on.
    ''' </summary>
    Public Function FreePort() As Integer
        ' Port 0 lets the system pick a free port. After Stop the port stays free, with nothing
        ' listening, until something else takes it.
        Dim myListener As New TcpListener(IPAddress.Loopback, 0)
        myListener.Start()
        Dim intPort As Integer = DirectCast(myListener.LocalEndpoint, IPEndPoint).Port
        myListener.Stop()
        Return intPort
    End Function

    ''' <summary>
    ''' The value a procedure call passed for paramName (as ScriptedDatabase writes the call).
    ''' </summary>
    Public Function ValueOf(paramCall As String, paramName As String) As String
        ' The leading space and the trailing = anchor the match to a whole name, so asking for
        ' Status does not match " @SyncStatus=".
        Dim intStart As Integer = paramCall.IndexOf(" @" & paramName & "=", StringComparison.Ordinal)
        If intStart < 0 Then Return Nothing
        ' Skips " @", the name and "=", which is the name length plus 3. For " @DocumentNo=D1", 10
        ' + 3 = 13 characters are skipped, landing on D.
        intStart += paramName.Length + 3
        ' The value runs to the next Chr(1), or to the end of the text if there is none; when the
        ' name is absent, the function has already returned Nothing.
        Dim intEnd As Integer = paramCall.IndexOf(ChrW(1), intStart)
        Return paramCall.Substring(intStart, If(intEnd < 0, paramCall.Length, intEnd) - intStart)
    End Function

End Module

''' <summary>
''' Stands in for the company database on a loopback port (TDS 7.4, no encryption). Each SQL batch
''' is kept in Requests as its text, each procedure call as "name @param=value" pairs (each value
''' ends with Chr(1)); a request is answered with the result sets of the first rule whose key
''' parts (joined by "&&") it all contains, or with error 50000 for a Fail rule, else with one row
''' affected and no result. A table with a primary key also carries its browse information, so
''' SqlCommandBuilder can write the UPDATE for it.
''' </summary>
Friend NotInheritable Class ScriptedDatabase
    Implements IDisposable

    ''' <summary>
    ''' Port 0 gives each instance its own free port, so tests never share a server.
    ''' </summary>
    Private ReadOnly FListener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Each rule maps a key to either a DataTable array (Answer) or a String (Fail); DoServe tells
    ''' them apart by type.
    ''' </summary>
    Private ReadOnly FRules As New List(Of KeyValuePair(Of String, Object))
    ''' <summary>
    ''' Connection threads write this list while tests read it, so every access is under SyncLock.
    ''' </summary>
    Private ReadOnly FRequests As New List(Of String)

    Public Sub New()
        ' The listener starts in the constructor, so the port is known as soon as ConnectionString
        ' is read.
        FListener.Start()
        ' A background thread, so a server left running does not keep the test process alive.
        Dim myThread As New Thread(AddressOf DoAccept) With {.IsBackground = True}
        myThread.Start()
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            ' Pooling=false makes each close end its socket, so every open starts a fresh login on
            ' this server. Connect Timeout=5 bounds a failed login to five seconds.
            Return String.Format("Data Source=localhost,{0};User ID=test;Password=test;Connect Timeout=5;Pooling=false", DirectCast(FListener.LocalEndpoint, IPEndPoint).Port)
        End Get
    End Property

    Public ReadOnly Property Requests As List(Of String)
        Get
            SyncLock FRequests
                ' Returns a copy taken under the lock, so tests can enumerate it while connection
                ' threads keep adding.
                Return New List(Of String)(FRequests)
            End SyncLock
        End Get
    End Property

    Public Sub Answer(paramKey As String, ParamArray paramTables As DataTable())
        SyncLock FRules
            ' Rules are checked in the order added and the first match wins, so a specific key
            ' must come before any broader key it contains.
            FRules.Add(New KeyValuePair(Of String, Object)(paramKey, paramTables))
        End SyncLock
    End Sub

    Public Sub Fail(paramKey As String, paramMessage As String)
        SyncLock FRules
            FRules.Add(New KeyValuePair(Of String, Object)(paramKey, paramMessage))
        End SyncLock
    End Sub

    Private Sub DoAccept()
        Try
            Do
                Dim myThread As New Thread(AddressOf DoServe) With {.IsBackground = True}
                ' One thread per connection. AcceptTcpClient throws once Dispose stops the
                ' listener, which ends this loop.
                myThread.Start(FListener.AcceptTcpClient())
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub DoServe(paramClient As Object)
        Dim myClient As TcpClient = DirectCast(paramClient, TcpClient)
        Try
            Dim myStream As NetworkStream = myClient.GetStream()
            Do
                Dim myType As Byte
                ' Reads one whole message, however many packets it spans; Nothing means the client
                ' closed.
                Dim myMessage As Byte() = DoReadMessage(myStream, myType)
                If myMessage Is Nothing Then Exit Do
                Dim myReply As New List(Of Byte)
                If myType = &H12 Then
                    ' Pre-login: version 15.0.2000, encryption not supported.
                    myReply.AddRange(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 15, 0, 7, &HD0, 0, 0, 2})
                ElseIf myType = &H10 Then
                    ' Login: the collation, the acknowledgement for TDS 7.4, then DONE.
                    DoAddToken(myReply, &HE3, New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0})
                    Dim myAck As New List(Of Byte) From {1, &H74, 0, 0, 4, 8}
                    myAck.AddRange(Encoding.Unicode.GetBytes("Scripted"))
                    myAck.AddRange(New Byte() {15, 0, 7, &HD0})
                    DoAddToken(myReply, &HAD, myAck.ToArray())
                    DoAddDone(myReply, &HFD, 0, 0)
                ElseIf myType = &HE Then
                    ' Transaction request: begin (5) gets a descriptor, commit (7) and rollback end it.
                    Dim intKind As Integer = BitConverter.ToUInt16(myMessage, BitConverter.ToInt32(myMessage, 0))
                    If intKind = 5 Then
                        DoAddToken(myReply, &HE3, New Byte() {8, 8, 1, 0, 0, 0, 0, 0, 0, 0, 0})
                    Else
                        DoAddToken(myReply, &HE3, New Byte() {CByte(If(intKind = 7, 9, 10)), 0, 8, 1, 0, 0, 0, 0, 0, 0, 0})
                    End If
                    DoAddDone(myReply, &HFD, 0, 0)
                ElseIf myType = 1 OrElse myType = 3 Then
                    ' SQL batch or procedure call, each after its ALL_HEADERS block.
                    Dim intHeaders As Integer = BitConverter.ToInt32(myMessage, 0)
                    ' A batch is the UTF-16 text after the headers block; DoReadCall turns a call
                    ' into "name @p=value" text.
                    Dim strAsked As String = If(myType = 3, DoReadCall(myMessage, intHeaders), Encoding.Unicode.GetString(myMessage, intHeaders, myMessage.Length - intHeaders))
                    SyncLock FRequests
                        ' Recorded before matching, so a call answered by Fail still shows up in
                        ' Requests.
                        FRequests.Add(strAsked)
                    End SyncLock
                    Dim myAnswer As Object = Nothing
                    SyncLock FRules
                        ' A key "A&&B" matches only text that contains both A and B. With no
                        ' match, FirstOrDefault yields a pair whose Value is Nothing.
                        myAnswer = FRules.FirstOrDefault(Function(r) r.Key.Split({"&&"}, StringSplitOptions.None).All(Function(k) strAsked.Contains(k))).Value
                    End SyncLock
                    ' Calls and batches end with different done tokens.
                    Dim bytDone As Byte = CByte(If(myType = 3, &HFE, &HFD))
                    If TypeOf myAnswer Is String Then
                        Dim strError As String = DirectCast(myAnswer, String)
                        Dim myError As New List(Of Byte)
                        myError.AddRange(BitConverter.GetBytes(50000))
                        myError.AddRange(New Byte() {1, 16})
                        ' The message length is written in characters, followed by the text as
                        ' UTF-16.
                        myError.AddRange(BitConverter.GetBytes(CUShort(strError.Length)))
                        myError.AddRange(Encoding.Unicode.GetBytes(strError))
                        myError.AddRange(New Byte() {0, 0})
                        myError.AddRange(BitConverter.GetBytes(1))
                        DoAddToken(myReply, &HAA, myError.ToArray())
                        ' A done token closes the reply after the error token.
                        DoAddDone(myReply, bytDone, 2, 0)
                    ElseIf myAnswer IsNot Nothing Then
                        Dim myTables As DataTable() = DirectCast(myAnswer, DataTable())
                        For intTable As Integer = 0 To myTables.Length - 1
                            DoAddTable(myReply, myTables(intTable))
                            ' A done token carrying its row count follows every table, with a
                            ' different status on the last table than on the others.
                            DoAddDone(myReply, bytDone, CUShort(If(intTable < myTables.Length - 1, &H11, &H10)), myTables(intTable).Rows.Count)
                        Next
                    Else
                        ' With no rule, the reply reports one row affected and no result set, so
                        ' inserts, updates and EXEC calls look successful while queries read no
                        ' rows.
                        DoAddDone(myReply, bytDone, &H10, 1)
                    End If
                Else
                    ' Attention: acknowledge the cancel.
                    DoAddDone(myReply, &HFD, &H20, 0)
                End If
                ' Packets of at most 4096 bytes, the last one marked end of message.
                Dim intOffset As Integer = 0
                ' Splits the reply into packets carrying at most 4088 bytes after an 8-byte
                ' header. For example, 5000 bytes go as 4088 + 912, with header lengths 4096 and
                ' 920.
                Do
                    Dim intCount As Integer = Math.Min(4088, myReply.Count - intOffset)
                    ' The second header byte is 1 only on the packet that finishes the reply. The
                    ' length, header included, is written high byte first.
                    Dim myPacket As New List(Of Byte) From {4, CByte(If(intOffset + intCount >= myReply.Count, 1, 0)), CByte((intCount + 8) >> 8), CByte((intCount + 8) And &HFF), 0, 0, 1, 0}
                    myPacket.AddRange(myReply.GetRange(intOffset, intCount))
                    myStream.Write(myPacket.ToArray(), 0, myPacket.Count)
                    intOffset += intCount
                Loop While intOffset < myReply.Count
            Loop
        Catch ex As Exception
            ' The client went away.
        Finally
            ' Closing ends only this connection; the listener keeps accepting others.
            myClient.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A procedure call as text: its name (or #id for sp_executesql and the like), then each
    ''' parameter as " @name=value" followed by Chr(1).
    ''' </summary>
    Private Shared Function DoReadCall(paramMessage As Byte(), paramOffset As Integer) As String
        Dim sbCall As New StringBuilder
        ' Reading starts after the two-byte name length.
        Dim intPos As Integer = paramOffset + 2
        Dim intNameLength As Integer = BitConverter.ToUInt16(paramMessage, paramOffset)
        ' &HFFFF in place of a length means a number follows instead of a name.
        If intNameLength = &HFFFF Then
            sbCall.Append("#" & BitConverter.ToUInt16(paramMessage, intPos))
            intPos += 2
        Else
            sbCall.Append(Encoding.Unicode.GetString(paramMessage, intPos, intNameLength * 2))
            intPos += intNameLength * 2
        End If
        ' Skips the two bytes between the name and the first parameter.
        intPos += 2
        While intPos < paramMessage.Length
            ' Each parameter name is preceded by its length in characters, stored in one byte.
            Dim intLength As Integer = paramMessage(intPos)
            ' TrimStart followed by Insert makes the name start with exactly one @, whether or not
            ' the client sent one.
            sbCall.Append(" " & Encoding.Unicode.GetString(paramMessage, intPos + 1, intLength * 2).TrimStart("@"c).Insert(0, "@") & "=")
            ' Moves past the length byte, the UTF-16 name and one further byte, landing on the
            ' type.
            intPos += 1 + intLength * 2 + 1
            Dim bytType As Byte = paramMessage(intPos)
            intPos += 1
            Select Case bytType
                Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                    Dim intMax As Integer = BitConverter.ToUInt16(paramMessage, intPos)
                    ' The two binary types carry only the two-byte maximum length. The four text
                    ' types carry five bytes more, seven in all.
                    intPos += If(bytType = &HA5 OrElse bytType = &HAD, 2, 7)
                    Dim myValue As New List(Of Byte)
                    Dim blnNull As Boolean
                    ' A maximum of &HFFFF marks a chunked value: an eight-byte total (all ones for
                    ' NULL), then chunks that each start with a four-byte length, ending at a zero
                    ' length.
                    If intMax = &HFFFF Then
                        blnNull = BitConverter.ToUInt64(paramMessage, intPos) = ULong.MaxValue
                        intPos += 8
                        Do Until blnNull
                            Dim intChunk As Integer = BitConverter.ToInt32(paramMessage, intPos)
                            intPos += 4
                            If intChunk = 0 Then Exit Do
                            myValue.AddRange(paramMessage.Skip(intPos).Take(intChunk))
                            intPos += intChunk
                        Loop
                    Else
                        ' Otherwise a two-byte length precedes the value, with &HFFFF marking
                        ' NULL.
                        Dim intValue As Integer = BitConverter.ToUInt16(paramMessage, intPos)
                        intPos += 2
                        blnNull = intValue = &HFFFF
                        If Not blnNull Then
                            myValue.AddRange(paramMessage.Skip(intPos).Take(intValue))
                            intPos += intValue
                        End If
                    End If
                    If blnNull Then
                        sbCall.Append("NULL")
                    ElseIf bytType = &HE7 OrElse bytType = &HEF Then
                        ' The two Unicode types decode as UTF-16, the next two as ASCII, and
                        ' binary is written as 0x followed by hex.
                        sbCall.Append(Encoding.Unicode.GetString(myValue.ToArray()))
                    ElseIf bytType = &HA7 OrElse bytType = &HAF Then
                        sbCall.Append(Encoding.ASCII.GetString(myValue.ToArray()))
                    Else
                        sbCall.Append("0x" & BitConverter.ToString(myValue.ToArray()).Replace("-", ""))
                    End If
                Case &H63
                    ' ntext, as a statement too long for nvarchar(4000) goes: its size and collation,
                    ' then the value's length and text.
                    intPos += 9
                    ' A negative length means NULL; Math.Max keeps both the read and the advance
                    ' at zero in that case.
                    Dim intValue As Integer = BitConverter.ToInt32(paramMessage, intPos)
                    intPos += 4
                    sbCall.Append(If(intValue < 0, "NULL", Encoding.Unicode.GetString(paramMessage, intPos, Math.Max(intValue, 0))))
                    intPos += Math.Max(intValue, 0)
                Case &H6A, &H6C, &H26, &H68, &H6D, &H6F, &H6E, &H24, &H28, &H29, &H2A, &H2B
                    Dim bytScale As Byte = 0
                    ' For the two decimal types the scale is the third of three bytes after the
                    ' type byte. &H28 has no scale byte, and the other types have one.
                    If bytType = &H6A OrElse bytType = &H6C Then
                        bytScale = paramMessage(intPos + 2)
                        intPos += 3
                    ElseIf bytType <> &H28 Then
                        bytScale = paramMessage(intPos)
                        intPos += 1
                    End If
                    ' A one-byte length follows, then the value itself, which DoFormatValue
                    ' formats.
                    Dim intValue As Integer = paramMessage(intPos)
                    intPos += 1
                    sbCall.Append(DoFormatValue(bytType, bytScale, paramMessage.Skip(intPos).Take(intValue).ToArray()))
                    intPos += intValue
                Case Else
                    ' For an unknown type there is no way to find where the next parameter starts,
                    ' so reading stops after a ? marker.
                    sbCall.Append("?" & ChrW(1))
                    Exit While
            End Select
            ' Each value, NULL included, ends with Chr(1), the delimiter ValueOf searches for.
            sbCall.Append(ChrW(1))
        End While
        Return sbCall.ToString
    End Function

    Private Shared Function DoFormatValue(paramType As Byte, paramScale As Byte, paramValue As Byte()) As String
        ' A zero-length value is written as NULL.
        If paramValue.Length = 0 Then Return "NULL"
        Select Case paramType
            Case &H6A, &H6C
                Dim myBits(15) As Byte
                ' Byte 0 is the sign, with 0 meaning negative; the rest is the magnitude, least
                ' significant byte first. Its first twelve bytes feed the Decimal constructor
                ' along with the scale, so sign 1, magnitude 105 and scale 1 give 10.5.
                Array.Copy(paramValue, 1, myBits, 0, paramValue.Length - 1)
                ' Invariant culture keeps a point as the separator in the call text.
                Return New Decimal(BitConverter.ToInt32(myBits, 0), BitConverter.ToInt32(myBits, 4), BitConverter.ToInt32(myBits, 8), paramValue(0) = 0, paramScale).ToString(CultureInfo.InvariantCulture)
            Case &H26
                ' The value's length picks the integer width: 8, 2 or 1 bytes, otherwise 4.
                If paramValue.Length = 8 Then Return BitConverter.ToInt64(paramValue, 0).ToString
                If paramValue.Length = 2 Then Return BitConverter.ToInt16(paramValue, 0).ToString
                If paramValue.Length = 1 Then Return paramValue(0).ToString
                Return BitConverter.ToInt32(paramValue, 0).ToString
            Case &H68
                ' Any nonzero byte reads as True.
                Return (paramValue(0) <> 0).ToString
            Case &H6D
                ' Four bytes are read as Single, anything else as Double.
                Return If(paramValue.Length = 4, BitConverter.ToSingle(paramValue, 0), BitConverter.ToDouble(paramValue, 0)).ToString(CultureInfo.InvariantCulture)
            Case &H6F
                ' The first four bytes count days from the start of 1900; the next four count
                ' units that become milliseconds when divided by 0.3. For example, 10,800,000 /
                ' 0.3 = 36,000,000 ms, which is 10:00:00.
                Dim dtmValue As Date = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(paramValue, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(paramValue, 4) / 0.3))
                ' Written to whole seconds, so milliseconds are dropped from the text.
                Return dtmValue.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            Case Else
                Return "0x" & BitConverter.ToString(paramValue).Replace("-", "")
        End Select
    End Function

    ''' <summary>
    ''' One result set: whole numbers as int, decimals as decimal(38,4), dates as datetime, bytes
    ''' as varbinary(max), anything else as nvarchar(max).
    ''' </summary>
    Private Shared Sub DoAddTable(paramReply As List(Of Byte), paramTable As DataTable)
        paramReply.Add(&H81)
        ' The column count as two bytes, followed by each column's description.
        paramReply.AddRange(BitConverter.GetBytes(CUShort(paramTable.Columns.Count)))
        For Each myColumn As DataColumn In paramTable.Columns
            ' Six fixed bytes come before each column's type.
            paramReply.AddRange(New Byte() {0, 0, 0, 0, 9, 0})
            ' The column's .NET type picks the wire type. Long, Double, Boolean and every other
            ' type fall through to the text branch and go out as invariant text.
            If myColumn.DataType Is GetType(Integer) Then
                paramReply.AddRange(New Byte() {&H26, 4})
            ElseIf myColumn.DataType Is GetType(Decimal) Then
                ' Decimal columns are declared with scale 4, matching the times-10000 encoding of
                ' their values below.
                paramReply.AddRange(New Byte() {&H6A, 17, 38, 4})
            ElseIf myColumn.DataType Is GetType(Date) Then
                paramReply.AddRange(New Byte() {&H6F, 8})
            ElseIf myColumn.DataType Is GetType(Byte()) Then
                paramReply.AddRange(New Byte() {&HA5, &HFF, &HFF})
            Else
                paramReply.AddRange(New Byte() {&HE7, &HFF, &HFF, 9, 4, &HD0, 0, &H34})
            End If
            ' The name length is one byte, counted in characters.
            paramReply.Add(CByte(myColumn.ColumnName.Length))
            paramReply.AddRange(Encoding.Unicode.GetBytes(myColumn.ColumnName))
        Next
        If paramTable.PrimaryKey.Length > 0 Then
            ' Browse information for SqlCommandBuilder: the base table and its key columns.
            Dim myName As New List(Of Byte) From {1}
            myName.AddRange(BitConverter.GetBytes(CUShort(paramTable.TableName.Length)))
            myName.AddRange(Encoding.Unicode.GetBytes(paramTable.TableName))
            DoAddToken(paramReply, &HA4, myName.ToArray())
            ' One entry per column: its position counted from 1, a fixed byte, and a flag that
            ' marks primary-key columns.
            DoAddToken(paramReply, &HA5, paramTable.Columns.Cast(Of DataColumn)().SelectMany(Function(c) New Byte() {CByte((c.Ordinal + 1) And &HFF), 1, CByte(If(paramTable.PrimaryKey.Contains(c), 8, 0))}).ToArray())
        End If
        For Each myRow As DataRow In paramTable.Rows
            ' Each row starts with a row token, followed by its values in column order.
            paramReply.Add(&HD1)
            For Each myColumn As DataColumn In paramTable.Columns
                Dim myValue As Object = myRow(myColumn)
                If myColumn.DataType Is GetType(Integer) OrElse myColumn.DataType Is GetType(Decimal) OrElse myColumn.DataType Is GetType(Date) Then
                    If myValue Is DBNull.Value Then
                        ' For the int, decimal and date types, a zero length marks DBNull.
                        paramReply.Add(0)
                    ElseIf myColumn.DataType Is GetType(Integer) Then
                        paramReply.Add(4)
                        paramReply.AddRange(BitConverter.GetBytes(CInt(myValue)))
                    ElseIf myColumn.DataType Is GetType(Decimal) Then
                        ' A decimal goes out as its absolute value times 10000, truncated, with a
                        ' separate sign byte. So 12.5 becomes 125000, and -1.23456 becomes 12345
                        ' with sign 0, read back as -1.2345.
                        Dim myBits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(CDec(myValue)) * 10000D))
                        paramReply.AddRange(New Byte() {17, CByte(If(CDec(myValue) < 0, 0, 1))})
                        paramReply.AddRange(BitConverter.GetBytes(myBits(0)))
                        paramReply.AddRange(BitConverter.GetBytes(myBits(1)))
                        paramReply.AddRange(BitConverter.GetBytes(myBits(2)))
                        ' Four zero bytes complete the sixteen-byte magnitude after the three
                        ' 32-bit words.
                        paramReply.AddRange(New Byte() {0, 0, 0, 0})
                    Else
                        paramReply.Add(8)
                        ' Whole days since the start of 1900 come from the date part, and the time
                        ' part goes as milliseconds times 0.3, rounded. So 10:00:00 gives
                        ' 36,000,000 x 0.3 = 10,800,000.
                        paramReply.AddRange(BitConverter.GetBytes(CInt((CDate(myValue).Date - New Date(1900, 1, 1)).TotalDays)))
                        paramReply.AddRange(BitConverter.GetBytes(CUInt(Math.Round(CDate(myValue).TimeOfDay.TotalMilliseconds * 0.3))))
                    End If
                ElseIf myValue Is DBNull.Value Then
                    ' A DBNull text or byte value is written as an all-ones eight-byte length.
                    paramReply.AddRange(BitConverter.GetBytes(ULong.MaxValue))
                Else
                    ' Values that are not bytes go out as UTF-16 of their invariant text, so 12.5
                    ' stays "12.5" under any culture.
                    Dim myBytes As Byte() = If(TypeOf myValue Is Byte(), DirectCast(myValue, Byte()), Encoding.Unicode.GetBytes(Convert.ToString(myValue, CultureInfo.InvariantCulture)))
                    ' The chunked form: the total length, then one chunk with its four-byte length
                    ' when there is content, then a zero length that ends the value. An empty
                    ' string sends only the total and the terminator.
                    paramReply.AddRange(BitConverter.GetBytes(CULng(myBytes.Length)))
                    If myBytes.Length > 0 Then
                        paramReply.AddRange(BitConverter.GetBytes(myBytes.Length))
                        paramReply.AddRange(myBytes)
                    End If
                    paramReply.AddRange(BitConverter.GetBytes(0))
                End If
            Next
        Next
    End Sub

    Private Shared Function DoReadMessage(paramStream As NetworkStream, ByRef paramType As Byte) As Byte()
        Dim myMessage As New List(Of Byte)
        Dim myHeader As Byte()
        Do
            ' Each packet starts with an 8-byte header. Byte 0 is the message type, and the value
            ' from the last packet is the one kept.
            myHeader = DoRead(paramStream, 8)
            If myHeader Is Nothing Then Return Nothing
            paramType = myHeader(0)
            ' Bytes 2 and 3 hold the packet length, high byte first, header included. So 16, 0
            ' means 4096 - 8 = 4088 payload bytes.
            Dim myPayload As Byte() = DoRead(paramStream, ((CInt(myHeader(2)) << 8) Or myHeader(3)) - 8)
            If myPayload Is Nothing Then Return Nothing
            myMessage.AddRange(myPayload)
        Loop While (myHeader(1) And 1) = 0
        Return myMessage.ToArray()
    End Function

    Private Shared Function DoRead(paramStream As NetworkStream, paramCount As Integer) As Byte()
        Dim myBytes(paramCount - 1) As Byte
        Dim intRead As Integer = 0
        ' NetworkStream.Read can return fewer bytes than asked, so this loops until it has them
        ' all. A return of 0 means the peer closed, and the whole read gives Nothing.
        While intRead < paramCount
            Dim intGot As Integer = paramStream.Read(myBytes, intRead, paramCount - intRead)
            If intGot <= 0 Then Return Nothing
            intRead += intGot
        End While
        Return myBytes
    End Function

    Private Shared Sub DoAddToken(paramReply As List(Of Byte), paramToken As Byte, paramBody As Byte())
        paramReply.Add(paramToken)
        ' The body length is written as two bytes, least significant first.
        paramReply.AddRange(BitConverter.GetBytes(CUShort(paramBody.Length)))
        paramReply.AddRange(paramBody)
    End Sub

    Private Shared Sub DoAddDone(paramReply As List(Of Byte), paramToken As Byte, paramStatus As UShort, paramCount As Long)
        paramReply.Add(paramToken)
        paramReply.AddRange(BitConverter.GetBytes(paramStatus))
        ' Two zero bytes sit between the status and the eight-byte row count.
        paramReply.AddRange(New Byte() {0, 0})
        paramReply.AddRange(BitConverter.GetBytes(paramCount))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stopping the listener ends DoAccept; open connections end when their clients close.
        FListener.Stop()
    End Sub
End Class

''' <summary>
''' A web server on http://localhost:(free port)/ that keeps each request as text ("METHOD path",
''' the headers as "Name: value" lines, a blank line, the body) and answers with the status and
''' body its handler gives for that text. It serves each connection on its own thread with plain
''' blocking socket calls.
''' </summary>
Friend NotInheritable Class JobHttpSink
    Implements IDisposable

    Private ReadOnly FListener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Called on the connection threads with each request's text; its status and body become the
    ''' reply.
    ''' </summary>
    Private ReadOnly FHandler As Func(Of String, Tuple(Of Integer, String))
    Private ReadOnly FRequests As New List(Of String)

    ''' <summary>
    ''' http://localhost:port/ (with the slash).
    ''' </summary>
    Public ReadOnly Property BaseUrl As String

    Public Sub New(paramHandler As Func(Of String, Tuple(Of Integer, String)))
        FHandler = paramHandler
        FListener.Start()
        ' BaseUrl ends with /, so callers append paths such as "rfid/" directly.
        BaseUrl = String.Format("http://localhost:{0}/", DirectCast(FListener.LocalEndpoint, IPEndPoint).Port)
        Dim myThread As New Thread(AddressOf DoAccept) With {.IsBackground = True}
        myThread.Start()
    End Sub

    Public ReadOnly Property Requests As List(Of String)
        Get
            SyncLock FRequests
                Return New List(Of String)(FRequests)
            End SyncLock
        End Get
    End Property

    Public Shared Function BodyOf(paramRequest As String) As String
        ' The blank line between headers and body is two line feeds, and the body starts right
        ' after them; it is empty when the request had none.
        Return paramRequest.Substring(paramRequest.IndexOf(vbLf & vbLf, StringComparison.Ordinal) + 2)
    End Function

    Private Sub DoAccept()
        Try
            Do
                Dim myClient As TcpClient = FListener.AcceptTcpClient()
                ' One thread per connection, each serving that connection's requests in turn.
                Dim myThread As New Thread(Sub() DoServe(myClient)) With {.IsBackground = True}
                myThread.Start()
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    ''' <summary>
    ''' Serves the requests of one connection (kept alive) until the client closes it.
    ''' </summary>
    Private Sub DoServe(paramClient As TcpClient)
        Try
            Using paramClient
                Dim myStream As NetworkStream = paramClient.GetStream()
                Do
                    Dim myHead As New List(Of Byte)
                    ' Reads one byte at a time until the head ends in CRLF CRLF, so no body bytes
                    ' are consumed with it. A closed stream leaves the Do and ends the connection.
                    While myHead.Count < 4 OrElse Encoding.ASCII.GetString(myHead.ToArray(), myHead.Count - 4, 4) <> vbCrLf & vbCrLf
                        Dim intByte As Integer = myStream.ReadByte()
                        If intByte < 0 Then Exit Do
                        myHead.Add(CByte(intByte))
                    End While
                    ' RemoveEmptyEntries drops the empty strings left by the closing CRLF CRLF.
                    Dim strLines As String() = Encoding.UTF8.GetString(myHead.ToArray()).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                    ' Keeps only the method and path from the request line, dropping the HTTP
                    ' version: "POST /rfid/MarkSold HTTP/1.1" becomes "POST /rfid/MarkSold".
                    Dim sbRequest As New StringBuilder(String.Join(" ", strLines(0).Split(" "c).Take(2)) & vbLf)
                    Dim intLength As Integer = 0
                    For Each strHeader As String In strLines.Skip(1)
                        sbRequest.Append(strHeader & vbLf)
                        ' Content-Length sets how many body bytes follow; without it the body is
                        ' empty.
                        If strHeader.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then intLength = CInt(strHeader.Substring(15).Trim)
                        ' A client that sent Expect: 100-continue holds back the body until it
                        ' gets this interim reply, so the reply is written before the body is
                        ' read.
                        If strHeader.StartsWith("Expect: 100-continue", StringComparison.OrdinalIgnoreCase) Then DoWrite(myStream, "HTTP/1.1 100 Continue" & vbCrLf & vbCrLf)
                    Next
                    ' For a zero length, intLength - 1 gives an empty array.
                    Dim myBody(intLength - 1) As Byte
                    Dim intRead As Integer = 0
                    While intRead < intLength
                        intRead += myStream.Read(myBody, intRead, intLength - intRead)
                    End While
                    ' The vbLf before the body adds the blank line BodyOf looks for, since each
                    ' header line already ends in vbLf.
                    sbRequest.Append(vbLf & Encoding.UTF8.GetString(myBody))
                    SyncLock FRequests
                        ' Recorded before the handler runs, so a request whose handler throws is
                        ' still in Requests.
                        FRequests.Add(sbRequest.ToString)
                    End SyncLock
                    ' A handler exception goes to the Catch and closes the connection with no
                    ' reply, which the client sees as a failed request.
                    Dim myReply As Tuple(Of Integer, String) = FHandler(sbRequest.ToString)
                    Dim bytReply As Byte() = Encoding.UTF8.GetBytes(myReply.Item2)
                    ' A 401 asks for Basic credentials, which a client holding only a CredentialCache waits for.
                    Dim strChallenge As String = If(myReply.Item1 = 401, "WWW-Authenticate: Basic realm=""local""" & vbCrLf, String.Empty)
                    ' Content-Length lets the client find the end of the reply and send its next
                    ' request on the same connection.
                    DoWrite(myStream, String.Format("HTTP/1.1 {0} Reply{1}{3}Content-Type: application/json{1}Content-Length: {2}{1}{1}", myReply.Item1, vbCrLf, bytReply.Length, strChallenge))
                    myStream.Write(bytReply, 0, bytReply.Length)
                Loop
            End Using
        Catch ex As Exception
            ' The client went away.
        End Try
    End Sub

    Private Shared Sub DoWrite(paramStream As NetworkStream, paramText As String)
        Dim bytText As Byte() = Encoding.ASCII.GetBytes(paramText)
        paramStream.Write(bytText, 0, bytText.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        FListener.Stop()
    End Sub
End Class

''' <summary>
''' An FTP server on 127.0.0.1:(free port) that takes any login and serves the files given (by
''' their full path, such as "/in/a.jpg") read-only: each folder's files listed by MLSD, each file
''' by RETR, through passive (PASV) data connections. Other commands are answered as done.
''' </summary>
Friend NotInheritable Class JobFtpSink
    Implements IDisposable

    Private ReadOnly FListener As New TcpListener(IPAddress.Loopback, 0)
    ''' <summary>
    ''' Keyed by full path with a leading slash, e.g. "/one/A100_EA.jpg".
    ''' </summary>
    Private ReadOnly FFiles As Dictionary(Of String, Byte())

    Public ReadOnly Property Port As Integer

    Public Sub New(paramFiles As Dictionary(Of String, Byte()))
        FFiles = paramFiles
        FListener.Start()
        ' Port is exposed so that data rows can put it in their FtpPort column.
        Port = DirectCast(FListener.LocalEndpoint, IPEndPoint).Port
        Dim myThread As New Thread(AddressOf DoAccept) With {.IsBackground = True}
        myThread.Start()
    End Sub

    Private Sub DoAccept()
        Try
            Do
                Dim myClient As TcpClient = FListener.AcceptTcpClient()
                Dim myThread As New Thread(Sub() DoServe(myClient)) With {.IsBackground = True}
                myThread.Start()
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    ''' <summary>
    ''' Answers the commands of one control connection until the client closes it.
    ''' </summary>
    Private Sub DoServe(paramClient As TcpClient)
        ' The current passive listener, shared between the PASV that opens it and the MLSD or RETR
        ' that uses it.
        Dim myData As TcpListener = Nothing
        Try
            Using paramClient
                Dim myStream As NetworkStream = paramClient.GetStream()
                Dim myReader As New StreamReader(myStream, Encoding.ASCII)
                ' The greeting goes out first, before any command is read.
                DoWrite(myStream, "220 Ready")
                Do
                    Dim strLine As String = myReader.ReadLine()
                    If strLine Is Nothing Then Exit Do
                    Dim strCommand As String = strLine.Split(" "c)(0).ToUpperInvariant()
                    ' The argument is everything after the first space, or empty when there is no
                    ' space.
                    Dim strArgument As String = If(strLine.Contains(" "), strLine.Substring(strLine.IndexOf(" "c) + 1), String.Empty)
                    Select Case strCommand
                        Case "USER"
                            DoWrite(myStream, "331 Password required")
                        Case "PASS"
                            DoWrite(myStream, "230 Logged in")
                        Case "FEAT"
                            ' FEAT advertises MLST with the type, size and modify facts that MLSD
                            ' lines carry.
                            DoWrite(myStream, "211-Features:" & vbCrLf & " MLST type*;size*;modify*;" & vbCrLf & "211 End")
                        Case "PWD"
                            DoWrite(myStream, "257 ""/"" is the current directory")
                        Case "PASV"
                            ' A new PASV replaces any listener an earlier PASV opened that no
                            ' transfer used.
                            If myData IsNot Nothing Then myData.Stop()
                            myData = New TcpListener(IPAddress.Loopback, 0)
                            myData.Start()
                            Dim intPort As Integer = DirectCast(myData.LocalEndpoint, IPEndPoint).Port
                            ' The port goes out as a high and a low byte: port 50000 gives 195 and
                            ' 80, since 195 x 256 + 80 = 50000.
                            DoWrite(myStream, String.Format("227 Entering Passive Mode (127,0,0,1,{0},{1})", intPort >> 8, intPort And &HFF))
                        Case "MLSD", "RETR"
                            ' The argument is normalized to one leading slash and no trailing
                            ' slash, so "one/" and "/one" both give "/one".
                            Dim strPath As String = "/" & strArgument.Trim("/"c)
                            Dim bytSent As Byte()
                            If strCommand = "MLSD" Then
                                ' Lists every file whose path starts with the folder plus a slash,
                                ' by the part after its last slash, one line each with its size
                                ' and a fixed modify time.
                                bytSent = Encoding.ASCII.GetBytes(String.Concat(FFiles.Where(Function(f) f.Key.StartsWith(strPath.TrimEnd("/"c) & "/", StringComparison.Ordinal)).
                                    Select(Function(f) String.Format("type=file;size={0};modify=20250301100000; {1}{2}", f.Value.Length, f.Key.Substring(f.Key.LastIndexOf("/"c) + 1), vbCrLf))))
                            Else
                                ' RETR looks the path up directly. An unknown path throws, and the
                                ' Catch closes the control connection.
                                bytSent = FFiles(strPath)
                            End If
                            DoWrite(myStream, "150 Opening data connection")
                            ' Waits for the client's data connection, writes all the bytes, then
                            ' closes it; the close marks the end of the data.
                            Using myDataClient As TcpClient = myData.AcceptTcpClient()
                                myDataClient.GetStream().Write(bytSent, 0, bytSent.Length)
                            End Using
                            ' Each passive listener serves one transfer, so the next transfer
                            ' needs a new PASV.
                            myData.Stop()
                            myData = Nothing
                            DoWrite(myStream, "226 Transfer complete")
                        Case Else
                            DoWrite(myStream, "200 OK")
                    End Select
                Loop
            End Using
        Catch ex As Exception
            ' The client went away.
        Finally
            ' Stops a passive listener left open if the connection ends between PASV and its
            ' transfer.
            If myData IsNot Nothing Then myData.Stop()
        End Try
    End Sub

    Private Shared Sub DoWrite(paramStream As NetworkStream, paramLine As String)
        ' Every reply ends with CRLF; multi-line replies such as FEAT carry their own CRLFs
        ' inside.
        Dim bytLine As Byte() = Encoding.ASCII.GetBytes(paramLine & vbCrLf)
        paramStream.Write(bytLine, 0, bytLine.Length)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops accepting new connections; connection threads end as their clients close.
        FListener.Stop()
    End Sub
End Class

Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Threading
Imports ClosedXML.Excel
Imports Xunit.Abstractions

''' <summary>
''' The client file imports (SmartIntegrationTaskManager.DoTask_* as SmartSyncManager calls them):
''' each run lists the files of its import folder, reads them through SmartExcelLib, rejects a file
''' without its columns into the Error folder and checks the documents in a complete file before it
''' saves them. No database is here: the company settings, which every run reads first, are an
''' empty row in the settings cache, and every other query fails as an unreachable server does.
''' </summary>
<Collection("Company settings cache")>
Public Class IntegrationImportTests

    Private ReadOnly FOutput As ITestOutputHelper

    Public Sub New(paramOutput As ITestOutputHelper)
        FOutput = paramOutput
    End Sub

    ''' <summary>
    ''' What a run left: its process log, its error log and the import folder.
    ''' </summary>
    Private Class ImportResult
        Public ProcessLog As String
        Public ErrorLog As String
        Public ImportPath As String
        Public IsDone As Boolean

        Public Function IsIn(paramFolder As String, paramFile As String) As Boolean
            Return File.Exists(Path.Combine(ImportPath, paramFolder, paramFile))
        End Function

        ''' <summary>
        ''' The columns the run reported missing ("Columns must exists for:" and one name a line).
        ''' </summary>
        Public Function MissingColumns() As List(Of String)
            Dim myColumns As New List(Of String)
            Dim myLines As String() = ErrorLog.Replace(vbCr, String.Empty).Split(ChrW(10))
            Dim intStart As Integer = Array.FindIndex(myLines, Function(s) s.StartsWith("Columns must exists for:")) + 1
            For i As Integer = intStart To myLines.Length - 1
                If intStart = 0 OrElse myLines(i).Trim = String.Empty Then Exit For
                myColumns.Add(myLines(i).Trim)
            Next
            Return myColumns
        End Function
    End Class

    ''' <summary>
    ''' Writes a workbook with one sheet, or a CSV file: paramRows(0) is the header row. Every cell
    ''' is text. With no rows, the file is text that no reader takes for a workbook.
    ''' </summary>
    Private Shared Sub WriteWorkbook(paramFile As String, paramRows As List(Of String()))
        If paramRows Is Nothing Then
            File.WriteAllText(paramFile, "not a workbook")
            Return
        End If
        If paramFile.EndsWith(".csv") Then
            File.WriteAllLines(paramFile, paramRows.Select(Function(r) String.Join(",", r)))
            Return
        End If
        Using myBook As New XLWorkbook()
            Dim mySheet As IXLWorksheet = myBook.Worksheets.Add("Sheet1")
            For r As Integer = 0 To paramRows.Count - 1
                For c As Integer = 0 To paramRows(r).Length - 1
                    mySheet.Cell(r + 1, c + 1).SetValue(paramRows(r)(c))
                Next
            Next
            myBook.SaveAs(paramFile)
        End Using
    End Sub

    ''' <summary>
    ''' Runs one import through the manager, as SmartSyncManager does, on the workbooks given
    ''' (file name and rows). The run has its own thread, so a run that waits on a dialog fails the
    ''' test instead of stopping it.
    ''' </summary>
    Private Function DoRunImport(paramTask As Func(Of SmartIntegrationTaskManager, Boolean), paramFiles As Dictionary(Of String, List(Of String())), Optional paramDb As ScriptedDatabase = Nothing) As ImportResult
        Dim myResult As New ImportResult With {.ImportPath = Path.Combine(Path.GetTempPath(), "ValbeRoImport-" & Guid.NewGuid().ToString("N"))}
        Directory.CreateDirectory(myResult.ImportPath)
        For Each myFile As KeyValuePair(Of String, List(Of String())) In paramFiles
            WriteWorkbook(Path.Combine(myResult.ImportPath, myFile.Key), myFile.Value)
        Next

        ' A loopback port that nothing listens on: every connection is refused at once.
        Dim myListener As New TcpListener(IPAddress.Loopback, 0)
        myListener.Start()
        Dim intPort As Integer = DirectCast(myListener.LocalEndpoint, IPEndPoint).Port
        myListener.Stop()
        Dim myConnection As New AcDBConnection With {.DBConnectionString = String.Format("Data Source=localhost,{0};Initial Catalog=TEST;User ID=test;Password=test;Connect Timeout=1;Pooling=false", intPort)}
        If paramDb IsNot Nothing Then myConnection = JobTestData.NewConnection(paramDb)

        ' The empty company settings row: every text setting empty, every other one its default.
        Dim myCacheField As FieldInfo = GetType(SmartCompanySystemSettingCache).GetField("FInstance", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim myOldCache As Object = myCacheField.GetValue(Nothing)
        Dim myCache As Object = FormatterServices.GetUninitializedObject(GetType(SmartCompanySystemSettingCache))
        For Each myField As FieldInfo In GetType(SmartCompanySystemSettingCache).GetFields(BindingFlags.NonPublic Or BindingFlags.Instance)
            If myField.FieldType Is GetType(String) Then myField.SetValue(myCache, String.Empty)
        Next
        myCacheField.SetValue(Nothing, myCache)
        Try
            Dim myThread As New Thread(
                Sub()
                    Dim myManager As New SmartIntegrationTaskManager(myConnection)
                    myManager.pbarMaster = New DevExpress.XtraEditors.ProgressBarControl
                    myManager.lblProgress = New DevExpress.XtraEditors.LabelControl
                    myManager.mmProcessLog = New DevExpress.XtraEditors.MemoEdit
                    myManager.SyncErrorLog = New Text.StringBuilder
                    myManager.AcCompanyID = "C1"
                    myManager.AcIntegrationProjectMID = "P1"
                    myManager.ImportPath = myResult.ImportPath
                    myManager.FileFormatFileName = "*" & Path.GetExtension(paramFiles.Keys.First())
                    myResult.IsDone = paramTask(myManager)
                    myResult.ProcessLog = myManager.mmProcessLog.Text
                    myResult.ErrorLog = myManager.SyncErrorLog.ToString
                End Sub)
            myThread.IsBackground = True
            myThread.Start()
            Assert.True(myThread.Join(TimeSpan.FromMinutes(2)), "The run did not finish.")
        Finally
            myCacheField.SetValue(Nothing, myOldCache)
        End Try
        FOutput.WriteLine(myResult.ProcessLog)
        FOutput.WriteLine("ERRORS: " & myResult.ErrorLog)
        Return myResult
    End Function

    ''' <summary>
    ''' A file without the client's columns ("a") goes to Error and the run names the columns it
    ''' lacks; in a second run the same file and a file with all those columns ("b", rows from
    ''' paramRows) are read, and "b" gets past the check. Returns the second run.
    ''' </summary>
    Private Function DoRunWithColumns(paramTask As Func(Of SmartIntegrationTaskManager, Boolean), paramRows As Func(Of List(Of String), List(Of String())), Optional paramExtension As String = ".xlsx", Optional paramBadHeader As String = "Unknown") As ImportResult
        Dim myBadRows As New List(Of String()) From {New String() {paramBadHeader}, New String() {"1"}}
        Dim myBad As ImportResult = DoRunImport(paramTask, New Dictionary(Of String, List(Of String())) From {{"a" & paramExtension, myBadRows}})
        Dim myColumns As List(Of String) = myBad.MissingColumns()
        Assert.True(myBad.IsDone)
        Assert.NotEmpty(myColumns)
        Assert.True(myBad.IsIn("Error", "a" & paramExtension))
        Assert.False(File.Exists(Path.Combine(myBad.ImportPath, "a" & paramExtension)))

        Dim myGood As ImportResult = DoRunImport(paramTask, New Dictionary(Of String, List(Of String())) From {{"a" & paramExtension, myBadRows}, {"b" & paramExtension, paramRows(myColumns)}})
        Assert.True(myGood.IsIn("Error", "a" & paramExtension))
        Assert.False(myGood.IsIn("Error", "b" & paramExtension))
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(myGood.ErrorLog, "Invalid File Format").Count)
        Assert.DoesNotContain("does not belong", myGood.ErrorLog)
        Return myGood
    End Function

    ''' <summary>
    ''' Rows for the columns: each row gives some columns a value; the others are "1".
    ''' </summary>
    Private Shared Function MakeRows(paramColumns As List(Of String), ParamArray paramRows As Dictionary(Of String, String)()) As List(Of String())
        Dim myRows As New List(Of String()) From {paramColumns.ToArray()}
        For Each myValues As Dictionary(Of String, String) In paramRows
            myRows.Add(paramColumns.Select(Function(c) If(myValues.ContainsKey(c), myValues(c), "1")).ToArray())
        Next
        Return myRows
    End Function

    ''' <summary>
    ''' Two lines of one document that disagree on a header column (the date).
    ''' </summary>
    Private Shared Function TwoDatesOneDocument(paramColumns As List(Of String)) As List(Of String())
        Return MakeRows(paramColumns, New Dictionary(Of String, String) From {{"AcCusInvoiceMID", "DOC1"}, {"DocumentDate", "01/02/2024"}},
                                      New Dictionary(Of String, String) From {{"AcCusInvoiceMID", "DOC1"}, {"DocumentDate", "02/02/2024"}})
    End Function

    ''' <summary>
    ''' One line of one document at location L1.
    ''' </summary>
    Private Shared Function OneLineAtL1(paramColumns As List(Of String)) As List(Of String())
        Return MakeRows(paramColumns, New Dictionary(Of String, String) From {{"Document Number", "DOC1"}, {"Document Date", "01/02/2024"}, {"Location ID", "L1"}})
    End Function

    ''' <summary>
    ''' A document whose lines disagree on its header is skipped with a log line, and the file stays
    ''' for the next run (a copy goes to Processed).
    ''' </summary>
    Private Shared Sub AssertDuplicateSkipped(paramResult As ImportResult)
        Assert.Contains("Record skipped due to Duplicate AcCusInvoiceMID within the Excel: DOC1", paramResult.ProcessLog)
        Assert.True(File.Exists(Path.Combine(paramResult.ImportPath, "b.xlsx")))
    End Sub

    ''' <summary>
    ''' A file whose location is not in the company is not imported and stays for the next run.
    ''' </summary>
    Private Shared Sub AssertLocationChecked(paramResult As ImportResult)
        Assert.Contains("Location ID: L1 not found.", paramResult.ProcessLog)
        Assert.True(File.Exists(Path.Combine(paramResult.ImportPath, "b.xlsx")))
    End Sub

    <Fact>
    Public Sub CA_CusInvoice_ReadsTheWorkbookThroughThePasswordImportAndChecksTheLocation()
        ' No encrypted workbook can be made here (nothing on the machine writes Office
        ' encryption), so a plain one goes through DoImportFileEncrypted, which hands on to
        ' DoImportFile. A CA file without its columns is only logged, not moved.
        Dim myBad As ImportResult = DoRunImport(Function(m) m.DoTask_CA_IMPORT_CUS_INVOICE(), New Dictionary(Of String, List(Of String())) From {{"a.xlsx", New List(Of String()) From {New String() {"Unknown"}, New String() {"1"}}}})
        Dim myColumns As List(Of String) = myBad.MissingColumns()
        Assert.Contains("Document Number", myColumns)
        Dim myGood As ImportResult = DoRunImport(Function(m) m.DoTask_CA_IMPORT_CUS_INVOICE(), New Dictionary(Of String, List(Of String())) From {{"b.xlsx", OneLineAtL1(myColumns)}})
        Assert.DoesNotContain("Invalid File Format", myGood.ProcessLog)
        AssertLocationChecked(myGood)
    End Sub

    <Fact>
    Public Sub DALLETOR_Stock_RejectsABadFileAndGoesOnToTheNext()
        Dim myResult As ImportResult = DoRunWithColumns(Function(m) m.DoTask_DALLETOR_IMPORT_STOCK(), Function(c) MakeRows(c, New Dictionary(Of String, String) From {{"AcStockID", "S1"}}))
        Assert.Contains("b.xlsx [2/2 files]", myResult.ProcessLog)
    End Sub

    <Fact>
    Public Sub DALLETOR_StockHierarchy_ReadsASheetWithoutTheTaxTypeColumn()
        ' The check does not ask for AcEInvoiceItemTaxTypeID, so a sheet without it gets to the save.
        Dim myResult As ImportResult = DoRunWithColumns(Function(m) m.DoTask_DALLETOR_IMPORT_STOCK_HIERARCHY(), Function(c) MakeRows(c, New Dictionary(Of String, String) From {{"AcStockUDGroup3ID", "G3"}}))
        Assert.Contains("Saving stock hierarchy: G3", myResult.ProcessLog)
    End Sub

    <Fact>
    Public Sub VALTERIA_CusInvoice_RejectsABadFileAndReadsTheNext()
        Dim myResult As ImportResult = DoRunWithColumns(Function(m) m.DoTask_VALTERIA_IMPORT_CUS_INVOICE(), Function(c) MakeRows(c, New Dictionary(Of String, String) From {{"Doc No.", "DOC1"}}))
        Assert.Contains("b.xlsx [2/2 files]", myResult.ProcessLog)
    End Sub

    <Fact>
    Public Sub DORVITIA_Stock_SavesARowWhoseStockAndUOMIDsMakeABarcodeLongerThanItsColumn()
        ' A 30-character stock ID and a 15-character UOM make a 46-character barcode; the row still
        ' gets to the save.
        Dim myResult As ImportResult = DoRunWithColumns(Function(m) m.DoTask_DORVITIA_IMPORT_STOCK(), Function(c) MakeRows(c, New Dictionary(Of String, String) From {{"AcStockID", New String("S"c, 30)}, {"AcStockUOMID", New String("U"c, 15)}}))
        Assert.Contains("Saving imported records to database...batch 1/1", myResult.ProcessLog)
    End Sub

    <Fact>
    Public Sub DORVITIA_CusInvoice_ChecksTheLocationOfACompleteFile()
        AssertLocationChecked(DoRunWithColumns(Function(m) m.DoTask_DORVITIA_IMPORT_CUS_INVOICE(), AddressOf OneLineAtL1))
    End Sub

    <Fact>
    Public Sub DORVITIA_CusDocuments_SaveTheLineTaxInTheNetFinalAndPayableAmounts()
        ' One line of 2 x 10.00 with TaxAmt 1.20, at a known location and customer: the header each
        ' run inserts carries 21.20 as net, final, payable and total including tax.
        For Each myJob As KeyValuePair(Of String, Func(Of SmartIntegrationTaskManager, Boolean)) In New Dictionary(Of String, Func(Of SmartIntegrationTaskManager, Boolean)) From {
            {"AcCusDebitNote", Function(m) m.DoTask_DORVITIA_IMPORT_CUS_DN()}, {"AcCusCreditNote", Function(m) m.DoTask_DORVITIA_IMPORT_CUS_CN()}, {"AcCusInvoice", Function(m) m.DoTask_DORVITIA_IMPORT_CUS_INVOICE()}}
            Using myDb As New ScriptedDatabase()
                myDb.Answer("SELECT AcLocationID FROM AcLocation", JobTestData.NewTable("AcLocationID", {"L1"}))
                myDb.Answer("SELECT AcCustomerID FROM AcCustomer", JobTestData.NewTable("AcCustomerID", {"C1"}))
                For Each strTable As String In {myJob.Key & "M", myJob.Key & "D"}
                    ' The header and line tables take the columns of their models, all as text.
                    Dim dtTable As New DataTable(strTable)
                    For Each myProperty As PropertyInfo In GetType(EldeNix.DynaMod.Models.AcCusDebitNoteM).Assembly.GetType(GetType(EldeNix.DynaMod.Models.AcCusDebitNoteM).Namespace & "." & strTable).GetProperties()
                        dtTable.Columns.Add(myProperty.Name, GetType(String))
                    Next
                    dtTable.PrimaryKey = {dtTable.Columns(strTable & "ID")}
                    myDb.Answer("FROM " & strTable & " WHERE 1 = 2", dtTable)
                Next
                Dim myColumns As List(Of String) = DoRunImport(myJob.Value, New Dictionary(Of String, List(Of String())) From {{"a.xlsx", New List(Of String()) From {New String() {"Unknown"}, New String() {"1"}}}}).MissingColumns()
                Dim myResult As ImportResult = DoRunImport(myJob.Value, New Dictionary(Of String, List(Of String())) From {{"b.xlsx", MakeRows(myColumns, New Dictionary(Of String, String) From {
                    {"Document Number", "DOC1"}, {"Document Date", "2024-02-01 00:00:00.000"}, {"Location ID", "L1"}, {"Customer ID", "C1"}, {"Quantity", "2"}, {"Unit Price", "10"}, {"Discount", "0"}, {"TaxInclusive", "0"}, {"TaxAmt", "1.20"}})}}, myDb)
                Assert.True(myResult.IsIn("Processed", "b.xlsx"))
                Dim strInsert As String = Assert.Single(myDb.Requests, Function(r) r.Contains("INSERT INTO [" & myJob.Key & "M]"))
                Dim lstInserted As List(Of String) = strInsert.Substring(strInsert.IndexOf("(") + 1, strInsert.IndexOf(")") - strInsert.IndexOf("(") - 1).Split(","c).Select(Function(c) c.Trim(" "c, "["c, "]"c)).ToList()
                For Each strColumn As String In {"DocumentNetAmount", "DocumentFinalAmount", "EInvoiceTotalPayableAmount", "EInvoiceTotalIncludingTax"}
                    Assert.Equal(myJob.Key & " " & strColumn & " 21.20", myJob.Key & " " & strColumn & " " & CDec(JobTestData.ValueOf(strInsert, "p" & (lstInserted.IndexOf(strColumn) + 1))).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
                Next
            End Using
        Next
    End Sub

    <Fact>
    Public Sub DocumentImports_WriteAnUnknownLocationToTheErrorLog()
        For Each myTask As Func(Of SmartIntegrationTaskManager, Boolean) In {Function(m) m.DoTask_DORVITIA_IMPORT_CUS_CN(), Function(m) m.DoTask_DORVITIA_IMPORT_CUS_DN(), Function(m) m.DoTask_DORVITIA_IMPORT_CUS_INVOICE(),
                                                                              Function(m) m.DoTask_MELMERIO_IMPORT_CUS_INVOICE(), Function(m) m.DoTask_MELMERIO_IMPORT_CUS_CN(), Function(m) m.DoTask_MELMERIO_IMPORT_CUS_DN(),
                                                                              Function(m) m.DoTask_MELMERIO_IMPORT_SUP_INVOICE(), Function(m) m.DoTask_MELMERIO_IMPORT_SUP_CN(), Function(m) m.DoTask_MELMERIO_IMPORT_SUP_DN(),
                                                                              Function(m) m.DoTask_BRAVETOR_IMPORT_CUS_INVOICE(), Function(m) m.DoTask_BRAVETOR_IMPORT_CUS_CN(), Function(m) m.DoTask_BRAVETOR_IMPORT_CUS_DN(),
                                                                              Function(m) m.DoTask_BRAVETOR_IMPORT_SUP_INVOICE(), Function(m) m.DoTask_BRAVETOR_IMPORT_SUP_CN(), Function(m) m.DoTask_BRAVETOR_IMPORT_SUP_DN()}
            Dim myResult As ImportResult = DoRunWithColumns(myTask, AddressOf OneLineAtL1)
            AssertLocationChecked(myResult)
            Assert.Contains("Location ID: L1 not found.", myResult.ErrorLog)
        Next
    End Sub

    <Fact>
    Public Sub MELDARIA_CusInvoice_SkipsADocumentWhoseLinesDisagree()
        AssertDuplicateSkipped(DoRunWithColumns(Function(m) m.DoTask_MELDARIA_IMPORT_CUS_INVOICE(), AddressOf TwoDatesOneDocument))
    End Sub

    <Fact>
    Public Sub DocumentImports_SendAFileWithAnUnreadableDateToErrorAndReadTheNext()
        ' The date of "b" is not dd/MM/yyyy, so its document fails before any lookup: "b" goes to
        ' Error with its message in the error log, and "c", which has no lines, still goes to
        ' Processed. The sheets also carry the currency and reference columns that some of these
        ' jobs read without listing them as required.
        For Each myTask As Func(Of SmartIntegrationTaskManager, Boolean) In {Function(m) m.DoTask_MELDARIA_IMPORT_CUS_INVOICE(), Function(m) m.DoTask_MELDARIA_IMPORT_CUS_CN(), Function(m) m.DoTask_MELDARIA_IMPORT_CUS_DN(),
                                                                              Function(m) m.DoTask_MELDARIA_IMPORT_SUP_INVOICE(), Function(m) m.DoTask_MELDARIA_IMPORT_SUP_CN(), Function(m) m.DoTask_MELDARIA_IMPORT_SUP_DN(),
                                                                              Function(m) m.DoTask_BRAVATEC_IMPORT_CUS_INVOICE(), Function(m) m.DoTask_BRAVATEC_IMPORT_CUS_CN(), Function(m) m.DoTask_BRAVATEC_IMPORT_CUS_DN(),
                                                                              Function(m) m.DoTask_BRAVATEC_IMPORT_SUP_INVOICE(), Function(m) m.DoTask_BRAVATEC_IMPORT_SUP_CN(), Function(m) m.DoTask_BRAVATEC_IMPORT_SUP_DN(),
                                                                              Function(m) m.DoTask_FENNEVEX_IMPORT_CUS_INVOICE(), Function(m) m.DoTask_FENNEVEX_IMPORT_CUS_CN(), Function(m) m.DoTask_FENNEVEX_IMPORT_CUS_DN()}
            Dim myColumns As List(Of String) = DoRunImport(myTask, New Dictionary(Of String, List(Of String())) From {{"a.xlsx", New List(Of String()) From {New String() {"Unknown"}, New String() {"1"}}}}).MissingColumns()
            myColumns = myColumns.Union({"Currency", "ExchangeRate", "Terms", "DO.NO", "CustomerRef", "SalesOrder", "ItemTotalPrice(MYR)", "CurrencyCode", "CurrencyRate"}).ToList()
            Dim myLine As New Dictionary(Of String, String) From {{"AcCusInvoiceMID", "DOC1"}, {"AcCusCreditNoteMID", "DOC1"}, {"AcCusDebitNoteMID", "DOC1"},
                                                                  {"AcSupInvoiceMID", "DOC1"}, {"AcSupCreditNoteMID", "DOC1"}, {"AcSupDebitNoteMID", "DOC1"}, {"DocumentDate", "2024-02-01"}}
            Dim myResult As ImportResult = DoRunImport(myTask, New Dictionary(Of String, List(Of String())) From {{"b.xlsx", MakeRows(myColumns, myLine)}, {"c.xlsx", MakeRows(myColumns)}})
            Assert.True(myResult.IsIn("Error", "b.xlsx"))
            Assert.Contains("DOC1: ", myResult.ErrorLog)
            Assert.True(myResult.IsIn("Processed", "c.xlsx"))
        Next
    End Sub

    <Fact>
    Public Sub BRAVATEC_CusInvoice_SkipsADocumentWhoseLinesDisagree()
        AssertDuplicateSkipped(DoRunWithColumns(Function(m) m.DoTask_BRAVATEC_IMPORT_CUS_INVOICE(), AddressOf TwoDatesOneDocument))
    End Sub

    <Fact>
    Public Sub FENNEVEX_CusInvoice_SkipsADocumentWhoseLinesDisagree()
        AssertDuplicateSkipped(DoRunWithColumns(Function(m) m.DoTask_FENNEVEX_IMPORT_CUS_INVOICE(), AddressOf TwoDatesOneDocument))
    End Sub

    <Fact>
    Public Sub FENNEVEX_CusCreditNote_SendsAFileWithoutItsCurrencyColumnToErrorAndReadsTheNext()
        ' Currency is read for every note, so a file without it goes to Error like a file without
        ' any other column the run reads.
        AssertAFileWithoutTheColumnGoesToErrorAndTheNextIsRead(New Dictionary(Of Func(Of SmartIntegrationTaskManager, Boolean), String) From {
            {Function(m) m.DoTask_FENNEVEX_IMPORT_CUS_CN(), "Currency"}}, {"Currency", "ExchangeRate", "Terms", "DO.NO", "CustomerRef", "SalesOrder", "ItemTotalPrice(MYR)"})
    End Sub

    <Fact>
    Public Sub FENNEVEX_CusCreditNote_DoesNotSkipANoteWhoseLinesDifferOnlyInTaxType()
        ' TaxType is a line field, so the two lines make one note. Their date ("1") does not
        ' parse, so the note fails at the calculation, before any lookup, and its file goes to
        ' Error.
        Dim myColumns As List(Of String) = DoRunImport(Function(m) m.DoTask_FENNEVEX_IMPORT_CUS_CN(), New Dictionary(Of String, List(Of String())) From {{"a.xlsx", New List(Of String()) From {New String() {"Unknown"}, New String() {"1"}}}}).MissingColumns()
        Dim myResult As ImportResult = DoRunImport(Function(m) m.DoTask_FENNEVEX_IMPORT_CUS_CN(),
                                                   New Dictionary(Of String, List(Of String())) From {{"b.xlsx", MakeRows(myColumns, New Dictionary(Of String, String) From {{"AcCusCreditNoteMID", "DOC1"}, {"TaxType", ""}},
                                                                                                                                    New Dictionary(Of String, String) From {{"AcCusCreditNoteMID", "DOC1"}, {"TaxType", "SR"}})}})
        Assert.Contains("Document Date: 1", myResult.ProcessLog)
        Assert.DoesNotContain("Record skipped due to Duplicate", myResult.ProcessLog)
        Assert.True(myResult.IsIn("Error", "b.xlsx"))
    End Sub

    <Fact>
    Public Sub SYLANOR_CusDebitNote_RejectsABadFileAndChecksTheNext()
        AssertLocationChecked(DoRunWithColumns(Function(m) m.DoTask_SYLANOR_IMPORT_CUS_DN(), AddressOf OneLineAtL1))
    End Sub

    <Fact>
    Public Sub SYLANOR_CusDebitNote_SendsAnUnreadableFileToErrorAndChecksTheNext()
        Dim myResult As ImportResult = DoRunImport(Function(m) m.DoTask_SYLANOR_IMPORT_CUS_DN(),
            New Dictionary(Of String, List(Of String())) From {{"a.xlsx", Nothing}, {"b.xlsx", New List(Of String()) From {New String() {"Unknown"}, New String() {"1"}}}})
        Assert.True(myResult.IsIn("Error", "a.xlsx"))
        Assert.True(myResult.IsIn("Error", "b.xlsx"))
        Assert.Equal(2, Text.RegularExpressions.Regex.Matches(myResult.ErrorLog, "Invalid File Format").Count)
    End Sub

    <Fact>
    Public Sub SYLANOR_SupCreditNote_TrimsAPaddedLocationIDAndLogsTheFailedCheck()
        Dim myResult As ImportResult = DoRunWithColumns(Function(m) m.DoTask_SYLANOR_IMPORT_SUP_CN(),
                                                        Function(c) MakeRows(c, New Dictionary(Of String, String) From {{"Document Number", "DOC1"}, {"Document Date", "01/02/2024"}, {"Location ID", " L1 "}}))
        AssertLocationChecked(myResult)
        Assert.Contains("Location ID: L1 not found.", myResult.ErrorLog)
    End Sub

    <Fact>
    Public Sub SYLANOR_CusDocuments_SaveTheEInvoiceDiscountTotalInTheDocumentCurrency()
        ' One line of 2 x 50.00 less a discount of 10.00, at currency rate 4.5: the header each run
        ' inserts carries the e-invoice discount total as 10.00, in the currency of its e-invoice
        ' total excluding tax (90.00), not as the local 45.00.
        For Each myJob As KeyValuePair(Of String, Func(Of SmartIntegrationTaskManager, Boolean)) In New Dictionary(Of String, Func(Of SmartIntegrationTaskManager, Boolean)) From {
            {"AcCusDebitNote", Function(m) m.DoTask_SYLANOR_IMPORT_CUS_DN()}, {"AcCusCreditNote", Function(m) m.DoTask_SYLANOR_IMPORT_CUS_CN()}, {"AcCusInvoice", Function(m) m.DoTask_SYLANOR_IMPORT_CUS_INVOICE()}}
            Using myDb As New ScriptedDatabase()
                myDb.Answer("SELECT AcLocationID FROM AcLocation", JobTestData.NewTable("AcLocationID", {"L1"}))
                myDb.Answer("SELECT AcCustomerID FROM AcCustomer", JobTestData.NewTable("AcCustomerID", {"C1"}))
                myDb.Answer("SELECT TaxPercent FROM AcTax", JobTestData.NewTable("TaxPercent", {6D}))
                For Each strTable As String In {myJob.Key & "M", myJob.Key & "D"}
                    ' The header and line tables take the columns of their models, all as text.
                    Dim dtTable As New DataTable(strTable)
                    For Each myProperty As PropertyInfo In GetType(EldeNix.DynaMod.Models.AcCusDebitNoteM).Assembly.GetType(GetType(EldeNix.DynaMod.Models.AcCusDebitNoteM).Namespace & "." & strTable).GetProperties()
                        dtTable.Columns.Add(myProperty.Name, GetType(String))
                    Next
                    dtTable.PrimaryKey = {dtTable.Columns(strTable & "ID")}
                    myDb.Answer("FROM " & strTable & " WHERE 1 = 2", dtTable)
                Next
                Dim myColumns As List(Of String) = DoRunImport(myJob.Value, New Dictionary(Of String, List(Of String())) From {{"a.xlsx", New List(Of String()) From {New String() {"Unknown"}, New String() {"1"}}}}).MissingColumns()
                Dim myResult As ImportResult = DoRunImport(myJob.Value, New Dictionary(Of String, List(Of String())) From {{"b.xlsx", MakeRows(myColumns, New Dictionary(Of String, String) From {
                    {"Document Number", "DOC1"}, {"Document Date", "2024-02-01"}, {"Location ID", "L1"}, {"Customer ID", "C1"}, {"Currency Rate", "4.5"},
                    {"Quantity", "2"}, {"Unit Price", "50"}, {"Discount", "10"}, {"TaxInclusive", "0"}, {"TaxAmt", "5.40"}})}}, myDb)
                Assert.True(myResult.IsIn("Processed", "b.xlsx"))
                Dim strInsert As String = Assert.Single(myDb.Requests, Function(r) r.Contains("INSERT INTO [" & myJob.Key & "M]"))
                Dim lstInserted As List(Of String) = strInsert.Substring(strInsert.IndexOf("(") + 1, strInsert.IndexOf(")") - strInsert.IndexOf("(") - 1).Split(","c).Select(Function(c) c.Trim(" "c, "["c, "]"c)).ToList()
                For Each myExpected As KeyValuePair(Of String, String) In New Dictionary(Of String, String) From {{"EInvoiceTotalExcludingTax", "90.00"}, {"EInvoiceTotalDiscountValue", "10.00"}}
                    Assert.Equal(myJob.Key & " " & myExpected.Key & " " & myExpected.Value, myJob.Key & " " & myExpected.Key & " " & CDec(JobTestData.ValueOf(strInsert, "p" & (lstInserted.IndexOf(myExpected.Key) + 1))).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
                Next
            End Using
        Next
    End Sub

    ''' <summary>
    ''' For each task, a file "b" without the column given (and with every other column the task
    ''' asks for, plus paramColumns) goes to Error naming only that column, and "c", which has all
    ''' the columns and no lines, is still read and goes to Processed.
    ''' </summary>
    Private Sub AssertAFileWithoutTheColumnGoesToErrorAndTheNextIsRead(paramTasks As Dictionary(Of Func(Of SmartIntegrationTaskManager, Boolean), String), paramColumns As String())
        For Each myTask As KeyValuePair(Of Func(Of SmartIntegrationTaskManager, Boolean), String) In paramTasks
            Dim myColumns As List(Of String) = DoRunImport(myTask.Key, New Dictionary(Of String, List(Of String())) From {{"a.xlsx", New List(Of String()) From {New String() {"Unknown"}, New String() {"1"}}}}).MissingColumns()
            myColumns = myColumns.Union(paramColumns).ToList()
            Dim myResult As ImportResult = DoRunImport(myTask.Key, New Dictionary(Of String, List(Of String())) From {
                {"b.xlsx", OneLineAtL1(myColumns.Where(Function(c) c <> myTask.Value).ToList())},
                {"c.xlsx", MakeRows(myColumns)}})
            Assert.True(myResult.IsIn("Error", "b.xlsx"))
            Assert.Equal({myTask.Value}, myResult.MissingColumns())
            Assert.True(myResult.IsIn("Processed", "c.xlsx"))
        Next
    End Sub

    <Fact>
    Public Sub SYLANOR_Imports_SendAFileWithoutSalesmanIDOrDocumentNumberOrigToErrorAndReadTheNext()
        ' Salesman ID (customer documents) and Document Number Orig (notes) are read for every
        ' document, so a file without them goes to Error like a file without any other column the
        ' run reads.
        AssertAFileWithoutTheColumnGoesToErrorAndTheNextIsRead(New Dictionary(Of Func(Of SmartIntegrationTaskManager, Boolean), String) From {
            {Function(m) m.DoTask_SYLANOR_IMPORT_CUS_INVOICE(), "Salesman ID"}, {Function(m) m.DoTask_SYLANOR_IMPORT_CUS_CN(), "Salesman ID"}, {Function(m) m.DoTask_SYLANOR_IMPORT_CUS_DN(), "Salesman ID"},
            {Function(m) m.DoTask_SYLANOR_IMPORT_SUP_CN(), "Document Number Orig"}, {Function(m) m.DoTask_SYLANOR_IMPORT_SUP_DN(), "Document Number Orig"}},
            {"Salesman ID", "TERMS", "Document Reference", "Document Remark", "Document Number Orig", "Discount", "Tax", "TaxInclusive", "TaxAmt"})
    End Sub

    <Fact>
    Public Sub BRAVETOR_Imports_SendAFileWithoutSalesmanIDOrDocumentReferenceToErrorAndReadTheNext()
        ' Salesman ID (customer documents) and Document Reference (supplier documents) are read for
        ' every document, so a file without them goes to Error like a file without any other
        ' column the run reads.
        AssertAFileWithoutTheColumnGoesToErrorAndTheNextIsRead(New Dictionary(Of Func(Of SmartIntegrationTaskManager, Boolean), String) From {
            {Function(m) m.DoTask_BRAVETOR_IMPORT_CUS_INVOICE(), "Salesman ID"}, {Function(m) m.DoTask_BRAVETOR_IMPORT_CUS_CN(), "Salesman ID"}, {Function(m) m.DoTask_BRAVETOR_IMPORT_CUS_DN(), "Salesman ID"},
            {Function(m) m.DoTask_BRAVETOR_IMPORT_SUP_INVOICE(), "Document Reference"}, {Function(m) m.DoTask_BRAVETOR_IMPORT_SUP_CN(), "Document Reference"}, {Function(m) m.DoTask_BRAVETOR_IMPORT_SUP_DN(), "Document Reference"}},
            {"Salesman ID", "TERMS", "Document Reference", "Document Remark", "Document Number Original", "Tax", "TaxInclusive", "TaxAmt", "Supplier Name", "Match Document No", "EInvoiceRefNumberCustom"})
    End Sub

    <Fact>
    Public Sub RENDATIX_SupImports_SendAFileWithoutDocumentReferenceToErrorAndReadTheNext()
        ' Document Reference is read for every document, so a file without it goes to Error like a
        ' file without any other column the run reads. (The customer imports refresh the company
        ' settings from the database before they list their files, so no run reaches them here.)
        AssertAFileWithoutTheColumnGoesToErrorAndTheNextIsRead(New Dictionary(Of Func(Of SmartIntegrationTaskManager, Boolean), String) From {
            {Function(m) m.DoTask_RENDATIX_IMPORT_SUP_INVOICE(), "Document Reference"}, {Function(m) m.DoTask_RENDATIX_IMPORT_SUP_CN(), "Document Reference"}, {Function(m) m.DoTask_RENDATIX_IMPORT_SUP_DN(), "Document Reference"}},
            {"Supplier Name", "Document Reference", "Document Remark", "Document Number Original", "Match Document No", "EInvoiceRefNumberCustom", "TaxAmt"})
    End Sub

    <Fact>
    Public Sub BRAVATEC_SupDebitNote_SendsAFileWithoutCurrencyCodeToErrorAndReadsTheNext()
        ' CurrencyCode is read for every note, as in the supplier invoice and credit note.
        AssertAFileWithoutTheColumnGoesToErrorAndTheNextIsRead(New Dictionary(Of Func(Of SmartIntegrationTaskManager, Boolean), String) From {
            {Function(m) m.DoTask_BRAVATEC_IMPORT_SUP_DN(), "CurrencyCode"}}, {"CurrencyCode", "CurrencyRate"})
    End Sub

    <Fact>
    Public Sub MELMERIO_CusDebitNote_RejectsABadFileAndChecksTheNext()
        AssertLocationChecked(DoRunWithColumns(Function(m) m.DoTask_MELMERIO_IMPORT_CUS_DN(), AddressOf OneLineAtL1))
    End Sub

    <Fact>
    Public Sub MELMERIO_CusDebitNote_SendsAFileWithoutItsTaxColumnToError()
        ' Tax is read for every line; a file without it goes to Error instead of ending the run.
        Dim myBad As ImportResult = DoRunImport(Function(m) m.DoTask_MELMERIO_IMPORT_CUS_DN(), New Dictionary(Of String, List(Of String())) From {{"a.xlsx", New List(Of String()) From {New String() {"Unknown"}, New String() {"1"}}}})
        Dim myColumns As List(Of String) = myBad.MissingColumns()
        myColumns.Remove("Tax")
        Dim myResult As ImportResult = DoRunImport(Function(m) m.DoTask_MELMERIO_IMPORT_CUS_DN(), New Dictionary(Of String, List(Of String())) From {{"b.xlsx", OneLineAtL1(myColumns)}})
        Assert.Equal(New List(Of String) From {"Tax"}, myResult.MissingColumns())
        Assert.True(myResult.IsIn("Error", "b.xlsx"))
    End Sub

    <Fact>
    Public Sub MELMERIO_SupInvoiceAndNotes_SendAFileWithoutTaxAmtToError()
        ' TaxAmt is read for every line, so a file without it goes to Error like a file without
        ' any other column the run reads, and the run goes on.
        For Each myTask As Func(Of SmartIntegrationTaskManager, Boolean) In {Function(m) m.DoTask_MELMERIO_IMPORT_SUP_INVOICE(), Function(m) m.DoTask_MELMERIO_IMPORT_SUP_CN(), Function(m) m.DoTask_MELMERIO_IMPORT_SUP_DN()}
            Dim myColumns As List(Of String) = DoRunImport(myTask, New Dictionary(Of String, List(Of String())) From {{"a.xlsx", New List(Of String()) From {New String() {"Unknown"}, New String() {"1"}}}}).MissingColumns()
            Dim myResult As ImportResult = DoRunImport(myTask, New Dictionary(Of String, List(Of String())) From {{"b.xlsx", OneLineAtL1(myColumns.Where(Function(c) c <> "TaxAmt").ToList())}})
            Assert.True(myResult.IsIn("Error", "b.xlsx"))
            Assert.Equal({"TaxAmt"}, myResult.MissingColumns())
        Next
    End Sub

    <Fact>
    Public Sub BRAVETOR_Customer_RejectsABadFileAndReadsTheNext()
        ' The run also copies four columns that its check does not ask for.
        Dim myResult As ImportResult = DoRunWithColumns(Function(m) m.DoTask_BRAVETOR_IMPORT_CUSTOMER(),
                                                        Function(c) MakeRows(c.Concat({"EInvoiceRegEmail", "EInvoiceAddressLine1", "EInvoiceAddressLine2", "EInvoiceAddressPostalZone"}).ToList(), New Dictionary(Of String, String) From {{"AcCustomerID", "CUS1"}}))
        Assert.Contains("Processing document: CUS1", myResult.ProcessLog)
    End Sub

    <Fact>
    Public Sub BRAVETOR_Customer_ReadsASheetWithoutTheFourColumnsItsCheckDoesNotAskFor()
        ' EInvoiceRegEmail, EInvoiceAddressLine1, EInvoiceAddressLine2 and EInvoiceAddressPostalZone
        ' are read only when present, so a sheet with just the checked columns gets to the save.
        Dim myResult As ImportResult = DoRunWithColumns(Function(m) m.DoTask_BRAVETOR_IMPORT_CUSTOMER(), Function(c) MakeRows(c, New Dictionary(Of String, String) From {{"AcCustomerID", "CUS1"}}))
        Assert.Contains("Saving customer: CUS1", myResult.ProcessLog)
    End Sub

    <Fact>
    Public Sub RENDATIX_SupInvoice_ChecksTheLocationOfACompleteFile()
        AssertLocationChecked(DoRunWithColumns(Function(m) m.DoTask_RENDATIX_IMPORT_SUP_INVOICE(), AddressOf OneLineAtL1))
    End Sub

    <Fact>
    Public Sub RENDATIX_SupCreditNote_DoesNotSkipADocumentWhoseLinesAgree()
        ' Two lines of one credit note with the same number and date make one document. Blank
        ' locations and suppliers are not looked up, so the run gets to the document.
        Dim myLine As New Dictionary(Of String, String) From {{"Document Number", "DOC1"}, {"Document Date", "01/02/2024"}, {"Location ID", ""}, {"Supplier ID", ""}}
        Dim myResult As ImportResult = DoRunWithColumns(Function(m) m.DoTask_RENDATIX_IMPORT_SUP_CN(), Function(c) MakeRows(c.Union({"Supplier Name", "Document Reference", "Document Remark", "EInvoiceRefNumberCustom", "TaxAmt", "Document Number Original"}).ToList(), myLine, myLine))
        Assert.Contains("Creating New Document: DOC1", myResult.ProcessLog)
        Assert.DoesNotContain("Record skipped due to Duplicate", myResult.ProcessLog)
    End Sub

    <Fact>
    Public Sub WELVIZO_CusInvoice_RejectsABadCsvFileAndReadsTheNext()
        ' The bad file keeps "Branch ID", so the columns it lacks leave out the one "b" adds.
        Dim myResult As ImportResult = DoRunWithColumns(Function(m) m.DoTask_WELVIZO_IMPORT_CUS_INVOICE(), Function(c) MakeRows(c.Concat({"Branch ID"}).ToList()), ".csv", "Branch ID")
        Assert.Contains("b.csv [2/2 files]", myResult.ProcessLog)
    End Sub

    <Fact>
    Public Sub WELVIZO_Imports_CheckTheBranchColumnOfEachFileAndLogItsUnknownBranches()
        ' "a" names its branch column "Branch Code", "b" names it "Branch ID": each file's branch
        ' check reads its own column, and both files stay for the next run with their unknown
        ' branch in the error log.
        For Each myTask As Func(Of SmartIntegrationTaskManager, Boolean) In {Function(m) m.DoTask_WELVIZO_IMPORT_CUS_INVOICE(), Function(m) m.DoTask_WELVIZO_IMPORT_CUS_CREDIT_NOTE(), Function(m) m.DoTask_WELVIZO_IMPORT_CUS_CASHSALES()}
            Dim myColumns As List(Of String) = DoRunImport(myTask, New Dictionary(Of String, List(Of String())) From {{"a.csv", New List(Of String()) From {New String() {"Branch ID"}, New String() {"1"}}}}).MissingColumns()
            Dim myResult As ImportResult = DoRunImport(myTask, New Dictionary(Of String, List(Of String())) From {
                {"a.csv", MakeRows(myColumns.Concat({"Branch Code"}).ToList(), New Dictionary(Of String, String) From {{"Branch Code", "L1"}})},
                {"b.csv", MakeRows(myColumns.Concat({"Branch ID"}).ToList(), New Dictionary(Of String, String) From {{"Branch ID", "L2"}})}})
            Assert.DoesNotContain("does not belong", myResult.ErrorLog)
            Assert.Contains("Location ID: L1 not found.", myResult.ErrorLog)
            Assert.Contains("Location ID: L2 not found.", myResult.ErrorLog)
            Assert.True(File.Exists(Path.Combine(myResult.ImportPath, "a.csv")))
            Assert.True(File.Exists(Path.Combine(myResult.ImportPath, "b.csv")))
        Next
    End Sub

    <Fact>
    Public Sub BRAVETOR_Customer_ReadsEachColumnUnderItsHeader_PastAColumnWithAnEmptyHeader()
        ' The first column has an empty header cell, so it is left out; the named columns after it keep their own values.
        Dim myResult As ImportResult = DoRunWithColumns(Function(m) m.DoTask_BRAVETOR_IMPORT_CUSTOMER(),
                                                        Function(c) MakeRows({""}.Concat(c).Concat({"EInvoiceRegEmail", "EInvoiceAddressLine1", "EInvoiceAddressLine2", "EInvoiceAddressPostalZone"}).ToList(), New Dictionary(Of String, String) From {{"", "NOTE"}, {"AcCustomerID", "CUS1"}}))
        Assert.Contains("Processing document: CUS1", myResult.ProcessLog)
    End Sub

    <Fact>
    Public Sub BRAVATEC_CusCreditAndDebitNote_DoNotSkipADocumentWhoseLinesAgree()
        ' Two lines of one document with the same header values make one group. Their date ("1")
        ' does not parse, so the document fails at the calculation, before any lookup, and its
        ' file goes to Error.
        For Each myTask As Func(Of SmartIntegrationTaskManager, Boolean) In {Function(m) m.DoTask_BRAVATEC_IMPORT_CUS_CN(), Function(m) m.DoTask_BRAVATEC_IMPORT_CUS_DN()}
            Dim myColumns As List(Of String) = DoRunWithColumns(myTask, AddressOf TwoDatesOneDocument).MissingColumns()
            Dim myLine As New Dictionary(Of String, String) From {{"AcCusCreditNoteMID", "DOC1"}, {"AcCusDebitNoteMID", "DOC1"}}
            Dim myResult As ImportResult = DoRunImport(myTask, New Dictionary(Of String, List(Of String())) From {{"b.xlsx", MakeRows(myColumns, myLine, myLine)}})
            Assert.Contains("Creating New Document: DOC1", myResult.ProcessLog)
            Assert.DoesNotContain("Record skipped due to Duplicate", myResult.ProcessLog)
            Assert.True(myResult.IsIn("Error", "b.xlsx"))
        Next
    End Sub

    <Fact>
    Public Sub BRAVATEC_CusInvoice_LeavesOnlyTheFileWithASkippedDocument()
        Dim myColumns As List(Of String) = DoRunWithColumns(Function(m) m.DoTask_BRAVATEC_IMPORT_CUS_INVOICE(), AddressOf TwoDatesOneDocument).MissingColumns()
        ' A later file of the same run, here one without lines, still goes to Processed.
        Dim myResult As ImportResult = DoRunImport(Function(m) m.DoTask_BRAVATEC_IMPORT_CUS_INVOICE(), New Dictionary(Of String, List(Of String())) From {{"b.xlsx", TwoDatesOneDocument(myColumns)}, {"c.xlsx", MakeRows(myColumns)}})
        AssertDuplicateSkipped(myResult)
        Assert.True(myResult.IsIn("Processed", "c.xlsx"))
        Assert.False(File.Exists(Path.Combine(myResult.ImportPath, "c.xlsx")))
    End Sub

    <Fact>
    Public Sub BRAVETOR_CusInvoice_DeletesACleanFileAfterAFileWithADuplicateDocument()
        ' Blank locations, customers and tax cells are not looked up, so both files get to their
        ' documents. "c" holds only a line without a document number and goes to Processed.
        Dim myBad As ImportResult = DoRunImport(Function(m) m.DoTask_BRAVETOR_IMPORT_CUS_INVOICE(), New Dictionary(Of String, List(Of String())) From {{"a.xlsx", New List(Of String()) From {New String() {"Unknown"}, New String() {"1"}}}})
        Dim myColumns As List(Of String) = myBad.MissingColumns().Union({"Tax", "TaxAmt", "TaxInclusive", "Salesman ID", "TERMS", "Document Reference", "Document Remark"}).ToList()
        Dim myBlank As New Dictionary(Of String, String) From {{"Location ID", ""}, {"Customer ID", ""}, {"Tax", ""}, {"Tax Type ID", ""}, {"TaxAmt", ""}}
        Dim myDuplicate As List(Of String()) = MakeRows(myColumns, New Dictionary(Of String, String)(myBlank) From {{"Document Number", "DOC1"}, {"Document Date", "01/02/2024"}},
                                                                   New Dictionary(Of String, String)(myBlank) From {{"Document Number", "DOC1"}, {"Document Date", "02/02/2024"}})
        Dim myClean As List(Of String()) = MakeRows(myColumns, New Dictionary(Of String, String)(myBlank) From {{"Document Number", ""}})
        Dim myResult As ImportResult = DoRunImport(Function(m) m.DoTask_BRAVETOR_IMPORT_CUS_INVOICE(), New Dictionary(Of String, List(Of String())) From {{"b.xlsx", myDuplicate}, {"c.xlsx", myClean}})
        Assert.Contains("Record skipped due to Duplicate Document Number within the Excel: DOC1", myResult.ProcessLog)
        Assert.True(File.Exists(Path.Combine(myResult.ImportPath, "b.xlsx")))
        Assert.True(myResult.IsIn("Processed", "c.xlsx"))
        Assert.False(File.Exists(Path.Combine(myResult.ImportPath, "c.xlsx")))
    End Sub

    <Fact>
    Public Sub BRAVETOR_SupDebitNote_TrimsAPaddedLocationID()
        AssertLocationChecked(DoRunWithColumns(Function(m) m.DoTask_BRAVETOR_IMPORT_SUP_DN(),
                                               Function(c) MakeRows(c, New Dictionary(Of String, String) From {{"Document Number", "DOC1"}, {"Document Date", "01/02/2024"}, {"Location ID", " L1 "}})))
    End Sub

    <Fact>
    Public Sub CA_CusInvoiceAndRefundNote_LeaveAFileWithoutItsColumnsAndCheckTheNext()
        For Each myTask As Func(Of SmartIntegrationTaskManager, Boolean) In {Function(m) m.DoTask_CA_IMPORT_CUS_INVOICE(), Function(m) m.DoTask_CA_IMPORT_CUS_REFUND_NOTE()}
            Dim myBadRows As New List(Of String()) From {New String() {"Unknown"}, New String() {"1"}}
            Dim myColumns As List(Of String) = DoRunImport(myTask, New Dictionary(Of String, List(Of String())) From {{"a.xlsx", myBadRows}}).MissingColumns()
            Dim myResult As ImportResult = DoRunImport(myTask, New Dictionary(Of String, List(Of String())) From {{"a.xlsx", myBadRows}, {"b.xlsx", OneLineAtL1(myColumns)}})
            Assert.True(File.Exists(Path.Combine(myResult.ImportPath, "a.xlsx")))
            Assert.DoesNotContain("does not belong", myResult.ErrorLog)
            AssertLocationChecked(myResult)
        Next
    End Sub

    <Fact>
    Public Sub BRAVATEC_CusInvoice_DoesNotSkipADocumentWhoseLinesDifferOnlyInTaxType()
        ' TaxType is a line field, so the two lines make one document. Their date ("1") does not
        ' parse, so the document fails at the calculation, before any lookup, and its file goes to
        ' Error.
        Dim myColumns As List(Of String) = DoRunWithColumns(Function(m) m.DoTask_BRAVATEC_IMPORT_CUS_INVOICE(), AddressOf TwoDatesOneDocument).MissingColumns()
        Dim myResult As ImportResult = DoRunImport(Function(m) m.DoTask_BRAVATEC_IMPORT_CUS_INVOICE(),
                                                   New Dictionary(Of String, List(Of String())) From {{"b.xlsx", MakeRows(myColumns, New Dictionary(Of String, String) From {{"AcCusInvoiceMID", "DOC1"}, {"TaxType", ""}},
                                                                                                                                    New Dictionary(Of String, String) From {{"AcCusInvoiceMID", "DOC1"}, {"TaxType", "SR"}})}})
        Assert.Contains("Document Date: 1", myResult.ProcessLog)
        Assert.DoesNotContain("Record skipped due to Duplicate", myResult.ProcessLog)
        Assert.True(myResult.IsIn("Error", "b.xlsx"))
    End Sub

End Class

<CollectionDefinition("Company settings cache", DisableParallelization:=True)>
Public Class CompanySettingsCacheCollection
End Class

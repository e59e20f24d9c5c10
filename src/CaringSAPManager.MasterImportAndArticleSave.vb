' Loads SAP master-data CSV exports into DataTables held by the class, and writes other in-memory
' article tables back to SQL Server. Each import function reads one file record by record with
' CsvHelper and the shared FCsvConfig. It looks up the row by the record's trimmed first field,
' updates that row or adds a new one, and returns the number of records read. Each save function
' empties its database table with TRUNCATE. It then turns every row, sorted by modification time,
' into an EXEC statement for a stored procedure and runs those statements in batches of
' BATCH_COMMIT_COUNT over one connection. The save functions write whatever rows their DataTables
' hold when they are called.
Imports System.IO
Imports System.Text
Imports System.Web.Services.Description
Imports CsvHelper
Imports CsvHelper.Configuration
Imports DevExpress.CodeParser
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit.Forms.SearchForm
Imports Newtonsoft.Json
Imports SmartAccLibrary

Partial Public Class CaringSAPManager

#Region "Define CSV File Configuration"

#End Region

#Region "Define DataTable To Store and Compare with Database"

#End Region

#Region "Read File And Save to DataTable"

    ''' <summary>
    ''' Merges a site-master CSV file into FdtAcCARSiteMaster and returns the number of records
    ''' read. A record whose trimmed first field matches an existing row's key updates that row in
    ''' place; otherwise a new row is built and added. Fields are read by position 0 to 43, so the
    ''' file must keep the column order used below. Any exception from reading, slicing or
    ''' conversion leaves the function after the readers are disposed, and rows already merged stay
    ''' in the table.
    ''' </summary>
    Public Function DoImportFile_AcCARSiteMaster(paramCSVFileName As String) As Integer

        ' Every record the reader returns is counted, so a key that appears twice in the file
        ' counts twice even though it ends up as one row.
        Dim vFileRowCount As Integer = 0

        Using vStreamReader As New StreamReader(paramCSVFileName)
            ' Both readers sit in Using blocks, so they are disposed and the file handle released
            ' even when a conversion below throws.
            Using vCsvReader As New CsvReader(vStreamReader, FCsvConfig)

                ' Read advances one record per pass and returns False at end of file; whether a
                ' header record is skipped depends on FCsvConfig.
                While vCsvReader.Read

                    vFileRowCount += 1

                    Dim vDataRow As DataRow
                    ' Rows.Find searches by the table's primary key and throws if the table has
                    ' none. Trimming makes " A1 " and "A1" resolve to the same row.
                    vDataRow = FdtAcCARSiteMaster.Rows.Find(vCsvReader.GetField(0).Trim)

                    Dim vNewRow As Boolean = False
                    ' A new row is only detached at this point and is added at the end of the
                    ' loop, after every column is set. A failure midway through a record therefore
                    ' never leaves a half-filled new row in the table. An existing row is edited
                    ' in place and can keep a partial update.
                    If vDataRow Is Nothing Then
                        vNewRow = True
                        vDataRow = FdtAcCARSiteMaster.NewRow
                        vDataRow("AcLocationID") = vCsvReader.GetField(0).Trim '// AcLocationID
                    End If

                    ' Apart from the key, the text fields of this import are stored untrimmed, so
                    ' padding in the file reaches the table as is.
                    vDataRow("storeName") = vCsvReader.GetField(1) '// StoreName Column2
                    vDataRow("compCodeName") = vCsvReader.GetField(2) '// CompCodeName Column3
                    vDataRow("streetName") = vCsvReader.GetField(3) '// StreetName Column4
                    vDataRow("posCode") = vCsvReader.GetField(4) '// PosCode Column5
                    vDataRow("city") = vCsvReader.GetField(5) '// City Column6
                    vDataRow("region") = vCsvReader.GetField(6) '// Region Column7
                    vDataRow("country") = vCsvReader.GetField(7) '// Country Column8
                    vDataRow("telNo") = vCsvReader.GetField(8) '// TelNo Column9
                    vDataRow("faxNo") = vCsvReader.GetField(9) '// FaxNo Column10
                    vDataRow("mobile") = vCsvReader.GetField(10) '// Mobile Column11
                    vDataRow("branchManager") = vCsvReader.GetField(11) '// BranchManager Column12

                    vDataRow("areaManager") = vCsvReader.GetField(12) '// Areamanager Column13
                    vDataRow("fullCompCodeName") = vCsvReader.GetField(13) '// FullCompCodeName Column14
                    vDataRow("longitude") = vCsvReader.GetField(14) '// Longitude Column15
                    vDataRow("latitude") = vCsvReader.GetField(15) '// Latitude Column16
                    vDataRow("registrationNo") = vCsvReader.GetField(16) '// RegistrationNo Column17
                    vDataRow("priceZone") = vCsvReader.GetField(17) '// PriceZone Column18

                    ' Opening and closing dates arrive as yyyymmdd text and are reshaped to
                    ' yyyy-mm-dd before parsing. A value shorter than eight characters, an empty
                    ' field included, makes Substring throw and ends the import.
                    Dim vOpeningDate As String = vCsvReader.GetField(18) '// OpeningDate Column19
                    Dim vClosingDate As String = vCsvReader.GetField(19) '// ClosingDate Column20

                    ' Assigning Nothing to a DateTime gives DateTime.MinValue; these locals serve
                    ' only as TryParse output slots.
                    Dim vTempOpeningDate As DateTime = Nothing
                    Dim vTempClosingDate As DateTime = Nothing

                    '// Convert vOpeningDate from yyyymmdd To yyyy-mm-dd and try convert to DateTime
                    vOpeningDate = String.Format("{0}-{1}-{2}", vOpeningDate.Substring(0, 4), vOpeningDate.Substring(4, 2), vOpeningDate.Substring(6, 2))
                    vClosingDate = String.Format("{0}-{1}-{2}", vClosingDate.Substring(0, 4), vClosingDate.Substring(4, 2), vClosingDate.Substring(6, 2))

                    ' Any parsed date at or after the start of year 3000 is stored as this cap,
                    ' and the fallbacks below are either this cap or the start of 1899. Every
                    ' stored opening, closing and blocking date therefore lies between those two
                    ' values.
                    Dim vLimitDate As New DateTime(3000, 1, 1)

                    ' TryParse uses the current culture and accepts the dash-separated year-first
                    ' form. Eight zeros become 0000-00-00, which fails to parse and takes the
                    ' fallback.
                    If DateTime.TryParse(vOpeningDate, vTempOpeningDate) Then
                        If vTempOpeningDate >= vLimitDate Then
                            vDataRow("openingDate") = vLimitDate
                        Else
                            vDataRow("openingDate") = vTempOpeningDate
                        End If
                    Else
                        ' An unparseable opening date falls back to the start of 1899, while an
                        ' unparseable closing date falls back to the year-3000 cap. The two
                        ' unknowns are stored at opposite ends of the range.
                        vDataRow("openingDate") = New DateTime(1899, 1, 1)
                    End If

                    If DateTime.TryParse(vClosingDate, vTempClosingDate) Then
                        If vTempClosingDate >= vLimitDate Then
                            vDataRow("closingDate") = vLimitDate
                        Else
                            vDataRow("closingDate") = vTempClosingDate
                        End If
                    Else
                        vDataRow("closingDate") = New DateTime(3000, 1, 1)
                    End If

                    vDataRow("blockingReason") = vCsvReader.GetField(20) '// BlockingReason Column21

                    ' Blocking dates use the same reshaping and cap, but unlike the opening date,
                    ' both fall back to the cap when they cannot be parsed.
                    Dim vBlockFromDate As String = vCsvReader.GetField(21) '// BlockFromDate Column22
                    Dim vBlockToDate As String = vCsvReader.GetField(22) '// BlockToDate Column23

                    Dim vTempBlockFromDate As DateTime = Nothing
                    Dim vTempBlockToDate As DateTime = Nothing

                    '// Convert vBlockFromDate from yyyymmdd To yyyy-mm-dd and try convert to DateTime
                    vBlockFromDate = String.Format("{0}-{1}-{2}", vBlockFromDate.Substring(0, 4), vBlockFromDate.Substring(4, 2), vBlockFromDate.Substring(6, 2))
                    vBlockToDate = String.Format("{0}-{1}-{2}", vBlockToDate.Substring(0, 4), vBlockToDate.Substring(4, 2), vBlockToDate.Substring(6, 2))

                    If DateTime.TryParse(vBlockFromDate, vTempBlockFromDate) Then
                        If vTempBlockFromDate >= vLimitDate Then
                            vDataRow("blockFromDate") = vLimitDate
                        Else
                            vDataRow("blockFromDate") = vTempBlockFromDate
                        End If
                    Else
                        vDataRow("blockFromDate") = New DateTime(3000, 1, 1)
                    End If

                    If DateTime.TryParse(vBlockToDate, vTempBlockToDate) Then
                        If vTempBlockToDate >= vLimitDate Then
                            vDataRow("blockToDate") = vLimitDate
                        Else
                            vDataRow("blockToDate") = vTempBlockToDate
                        End If
                    Else
                        vDataRow("blockToDate") = New DateTime(3000, 1, 1)
                    End If

                    vDataRow("regionDescription") = vCsvReader.GetField(23) '// RegionDescription Column24
                    vDataRow("searchTerm1") = vCsvReader.GetField(24) '// SearchTerm1 Column25
                    vDataRow("Street4") = vCsvReader.GetField(25) '// Street4 Column26
                    vDataRow("Street5") = vCsvReader.GetField(26) '// Street5 Column27

                    '// Read Data From SAP BAPI CSV in format hhmmss
                    Dim vBusinessHourMonFromRawString As String = vCsvReader.GetField(27) '// CARBusinessHourMonFrom Column28
                    ' Each day's from and to values arrive as hhmmss text, read here as raw
                    ' strings and converted below.
                    Dim vBusinessHourMonToRawString As String = vCsvReader.GetField(28) '// CARBusinessHourMonTo Column29
                    Dim vBusinessHourTueFromRawString As String = vCsvReader.GetField(29) '// CARBusinessHourTueFrom Column30
                    Dim vBusinessHourTueToRawString As String = vCsvReader.GetField(30) '// CARBusinessHourTueTo Column31
                    Dim vBusinessHourWedFromRawString As String = vCsvReader.GetField(31) '// CARBusinessHourWedFrom Column32
                    Dim vBusinessHourWedToRawString As String = vCsvReader.GetField(32) '// CARBusinessHourWedTo Column33
                    Dim vBusinessHourThuFromRawString As String = vCsvReader.GetField(33) '// CARBusinessHourThuFrom Column34
                    Dim vBusinessHourThuToRawString As String = vCsvReader.GetField(34) '// CARBusinessHourThuTo Column35
                    Dim vBusinessHourFriFromRawString As String = vCsvReader.GetField(35) '// CARBusinessHourFriFrom Column36
                    Dim vBusinessHourFriToRawString As String = vCsvReader.GetField(36) '// CARBusinessHourFriTo Column37
                    Dim vBusinessHourSatFromRawString As String = vCsvReader.GetField(37) '// CARBusinessHourSatFrom Column38
                    Dim vBusinessHourSatToRawString As String = vCsvReader.GetField(38) '// CARBusinessHourSatTo Column39
                    Dim vBusinessHourSunFromRawString As String = vCsvReader.GetField(39) '// CARBusinessHourSunFrom Column40
                    Dim vBusinessHourSunToRawString As String = vCsvReader.GetField(40) '// CARBusinessHourSunTo Column41

                    ' Every time starts at midnight of the import day, so an empty field is stored
                    ' as midnight today rather than as null, and the date part of every stored
                    ' time is the import day.
                    Dim vBusinessHourMonFrom As DateTime = DateAndTime.Today
                    Dim vBusinessHourMonTo As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourTueFrom As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourTueTo As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourWedFrom As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourWedTo As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourThuFrom As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourThuTo As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourFriFrom As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourFriTo As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourSatFrom As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourSatTo As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourSunFrom As DateTime = vBusinessHourMonFrom
                    Dim vBusinessHourSunTo As DateTime = vBusinessHourMonFrom

                    '// Convert vBusinessHourMonFromRawString from hhmmss to DateTime
                    If vBusinessHourMonFromRawString <> String.Empty Then
                        vBusinessHourMonFrom = vBusinessHourMonFrom.AddHours(vBusinessHourMonFromRawString.Substring(0, 2))
                        vBusinessHourMonFrom = vBusinessHourMonFrom.AddMinutes(vBusinessHourMonFromRawString.Substring(2, 2))
                        vBusinessHourMonFrom = vBusinessHourMonFrom.AddSeconds(vBusinessHourMonFromRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourMonToRawString from hhmmss to DateTime
                    If vBusinessHourMonToRawString <> String.Empty Then
                        vBusinessHourMonTo = vBusinessHourMonTo.AddHours(vBusinessHourMonToRawString.Substring(0, 2))
                        vBusinessHourMonTo = vBusinessHourMonTo.AddMinutes(vBusinessHourMonToRawString.Substring(2, 2))
                        vBusinessHourMonTo = vBusinessHourMonTo.AddSeconds(vBusinessHourMonToRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourTueFromRawString from hhmmss to DateTime
                    If vBusinessHourTueFromRawString <> String.Empty Then
                        vBusinessHourTueFrom = vBusinessHourTueFrom.AddHours(vBusinessHourTueFromRawString.Substring(0, 2))
                        vBusinessHourTueFrom = vBusinessHourTueFrom.AddMinutes(vBusinessHourTueFromRawString.Substring(2, 2))
                        vBusinessHourTueFrom = vBusinessHourTueFrom.AddSeconds(vBusinessHourTueFromRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourTueToRawString from hhmmss to DateTime
                    If vBusinessHourTueToRawString <> String.Empty Then
                        ' Each day repeats the Monday pattern, so all fourteen fields share the
                        ' same rules for empty, short and out-of-range input.
                        vBusinessHourTueTo = vBusinessHourTueTo.AddHours(vBusinessHourTueToRawString.Substring(0, 2))
                        vBusinessHourTueTo = vBusinessHourTueTo.AddMinutes(vBusinessHourTueToRawString.Substring(2, 2))
                        vBusinessHourTueTo = vBusinessHourTueTo.AddSeconds(vBusinessHourTueToRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourWedFromRawString from hhmmss to DateTime
                    If vBusinessHourWedFromRawString <> String.Empty Then
                        vBusinessHourWedFrom = vBusinessHourWedFrom.AddHours(vBusinessHourWedFromRawString.Substring(0, 2))
                        vBusinessHourWedFrom = vBusinessHourWedFrom.AddMinutes(vBusinessHourWedFromRawString.Substring(2, 2))
                        vBusinessHourWedFrom = vBusinessHourWedFrom.AddSeconds(vBusinessHourWedFromRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourWedToRawString from hhmmss to DateTime
                    If vBusinessHourWedToRawString <> String.Empty Then
                        vBusinessHourWedTo = vBusinessHourWedTo.AddHours(vBusinessHourWedToRawString.Substring(0, 2))
                        vBusinessHourWedTo = vBusinessHourWedTo.AddMinutes(vBusinessHourWedToRawString.Substring(2, 2))
                        vBusinessHourWedTo = vBusinessHourWedTo.AddSeconds(vBusinessHourWedToRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourThuFromRawString from hhmmss to DateTime
                    If vBusinessHourThuFromRawString <> String.Empty Then
                        vBusinessHourThuFrom = vBusinessHourThuFrom.AddHours(vBusinessHourThuFromRawString.Substring(0, 2))
                        vBusinessHourThuFrom = vBusinessHourThuFrom.AddMinutes(vBusinessHourThuFromRawString.Substring(2, 2))
                        vBusinessHourThuFrom = vBusinessHourThuFrom.AddSeconds(vBusinessHourThuFromRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourThuToRawString from hhmmss to DateTime
                    If vBusinessHourThuToRawString <> String.Empty Then
                        vBusinessHourThuTo = vBusinessHourThuTo.AddHours(vBusinessHourThuToRawString.Substring(0, 2))
                        vBusinessHourThuTo = vBusinessHourThuTo.AddMinutes(vBusinessHourThuToRawString.Substring(2, 2))
                        vBusinessHourThuTo = vBusinessHourThuTo.AddSeconds(vBusinessHourThuToRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourFriFromRawString from hhmmss to DateTime
                    If vBusinessHourFriFromRawString <> String.Empty Then
                        vBusinessHourFriFrom = vBusinessHourFriFrom.AddHours(vBusinessHourFriFromRawString.Substring(0, 2))
                        vBusinessHourFriFrom = vBusinessHourFriFrom.AddMinutes(vBusinessHourFriFromRawString.Substring(2, 2))
                        vBusinessHourFriFrom = vBusinessHourFriFrom.AddSeconds(vBusinessHourFriFromRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourFriToRawString from hhmmss to DateTime
                    If vBusinessHourFriToRawString <> String.Empty Then
                        vBusinessHourFriTo = vBusinessHourFriTo.AddHours(vBusinessHourFriToRawString.Substring(0, 2))
                        vBusinessHourFriTo = vBusinessHourFriTo.AddMinutes(vBusinessHourFriToRawString.Substring(2, 2))
                        vBusinessHourFriTo = vBusinessHourFriTo.AddSeconds(vBusinessHourFriToRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourSatFromRawString from hhmmss to DateTime
                    If vBusinessHourSatFromRawString <> String.Empty Then
                        vBusinessHourSatFrom = vBusinessHourSatFrom.AddHours(vBusinessHourSatFromRawString.Substring(0, 2))
                        vBusinessHourSatFrom = vBusinessHourSatFrom.AddMinutes(vBusinessHourSatFromRawString.Substring(2, 2))
                        vBusinessHourSatFrom = vBusinessHourSatFrom.AddSeconds(vBusinessHourSatFromRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourSatToRawString from hhmmss to DateTime
                    If vBusinessHourSatToRawString <> String.Empty Then
                        vBusinessHourSatTo = vBusinessHourSatTo.AddHours(vBusinessHourSatToRawString.Substring(0, 2))
                        vBusinessHourSatTo = vBusinessHourSatTo.AddMinutes(vBusinessHourSatToRawString.Substring(2, 2))
                        vBusinessHourSatTo = vBusinessHourSatTo.AddSeconds(vBusinessHourSatToRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourSunFromRawString from hhmmss to DateTime
                    If vBusinessHourSunFromRawString <> String.Empty Then
                        vBusinessHourSunFrom = vBusinessHourSunFrom.AddHours(vBusinessHourSunFromRawString.Substring(0, 2))
                        vBusinessHourSunFrom = vBusinessHourSunFrom.AddMinutes(vBusinessHourSunFromRawString.Substring(2, 2))
                        vBusinessHourSunFrom = vBusinessHourSunFrom.AddSeconds(vBusinessHourSunFromRawString.Substring(4, 2))
                    End If

                    '// Convert vBusinessHourSunToRawString from hhmmss to DateTime
                    If vBusinessHourSunToRawString <> String.Empty Then
                        vBusinessHourSunTo = vBusinessHourSunTo.AddHours(vBusinessHourSunToRawString.Substring(0, 2))
                        vBusinessHourSunTo = vBusinessHourSunTo.AddMinutes(vBusinessHourSunToRawString.Substring(2, 2))
                        vBusinessHourSunTo = vBusinessHourSunTo.AddSeconds(vBusinessHourSunToRawString.Substring(4, 2))
                    End If

                    ' The business-hour columns are assigned only after all fourteen values are
                    ' converted. A bad time on any day therefore leaves every business-hour column
                    ' of this record unchanged.
                    vDataRow("CARBusinessHourMonFrom") = vBusinessHourMonFrom '// CARBusinessHourMonFrom Column28
                    vDataRow("CARBusinessHourMonTo") = vBusinessHourMonTo '// CARBusinessHourMonTo Column29
                    vDataRow("CARBusinessHourTueFrom") = vBusinessHourTueFrom '// CARBusinessHourTueFrom Column30
                    vDataRow("CARBusinessHourTueTo") = vBusinessHourTueTo '// CARBusinessHourTueTo Column31
                    vDataRow("CARBusinessHourWedFrom") = vBusinessHourWedFrom '// CARBusinessHourWedFrom Column32
                    vDataRow("CARBusinessHourWedTo") = vBusinessHourWedTo '// CARBusinessHourWedTo Column33
                    vDataRow("CARBusinessHourThuFrom") = vBusinessHourThuFrom '// CARBusinessHourThuFrom Column34
                    vDataRow("CARBusinessHourThuTo") = vBusinessHourThuTo '// CARBusinessHourThuTo Column35
                    vDataRow("CARBusinessHourFriFrom") = vBusinessHourFriFrom '// CARBusinessHourFriFrom Column36
                    vDataRow("CARBusinessHourFriTo") = vBusinessHourFriTo '// CARBusinessHourFriTo Column37
                    vDataRow("CARBusinessHourSatFrom") = vBusinessHourSatFrom '// CARBusinessHourSatFrom Column38
                    vDataRow("CARBusinessHourSatTo") = vBusinessHourSatTo '// CARBusinessHourSatTo Column39
                    vDataRow("CARBusinessHourSunFrom") = vBusinessHourSunFrom '// CARBusinessHourSunFrom Column40
                    vDataRow("CARBusinessHourSunTo") = vBusinessHourSunTo '// CARBusinessHourSunTo Column41

                    Dim vCARAttribute2ID As String = vCsvReader.GetField(41) '// CARAttribute2ID Column42
                    Dim vCARAttribute2Description As String = vCsvReader.GetField(42) '// CARAttribute2Description Column43

                    ' The attribute ID and description are copied untrimmed, just as the other
                    ' text columns of this import are.
                    vDataRow("CARAttribute2ID") = vCARAttribute2ID
                    vDataRow("CARAttribute2Description") = vCARAttribute2Description

                    ' Unlike the brand and category imports, mDate here comes from the file.
                    ' Convert.ToDateTime parses it with the current culture and throws on empty or
                    ' unrecognised text.
                    Dim vMDate As DateTime = Convert.ToDateTime(vCsvReader.GetField(43)) '// mDate Column44

                    vDataRow("mDate") = vMDate
                    ' mDateOnly keeps the same calendar day with the time set to 00:00.
                    vDataRow("mDateOnly") = vMDate.Date

                    ' Adding only now keeps new rows out of the table until every column is set.
                    ' Rows.Add would throw on a duplicate key, but the Find above prevents that
                    ' within one run.
                    If vNewRow = True Then
                        FdtAcCARSiteMaster.Rows.Add(vDataRow)
                    End If

                End While

            End Using
        End Using

        ' This is the number of records read, not the number of rows added or changed.
        Return vFileRowCount

    End Function

    ''' <summary>
    ''' Merges a brand-master CSV into FdtAcCARBrandMaster with the same find-or-add pattern as the
    ''' site import, keyed by the trimmed first field. Only three file columns are used.
    ''' </summary>
    Public Function DoImportFile_AcCARBrandMaster(paramCSVFileName As String) As Integer

        Dim vFileRowCount As Integer = 0

        Using vStreamReader As New StreamReader(paramCSVFileName)
            Using vCsvReader As New CsvReader(vStreamReader, FCsvConfig)

                While vCsvReader.Read

                    vFileRowCount += 1

                    Dim vDataRow As DataRow

                    vDataRow = FdtAcCARBrandMaster.Rows.Find(vCsvReader.GetField(0).Trim)

                    Dim vNewRow As Boolean = False
                    If vDataRow Is Nothing Then
                        vNewRow = True
                        vDataRow = FdtAcCARBrandMaster.NewRow
                        vDataRow("AcStockBrandID") = vCsvReader.GetField(0).Trim '// AcStockBrandID
                    End If

                    ' The description and type ID are stored untrimmed; only the key is trimmed.
                    vDataRow("AcStockBrandDesc") = vCsvReader.GetField(1) '// AcStockBrandDesc Column2
                    vDataRow("BrandTypeID") = vCsvReader.GetField(2) '// BrandTypeID Column3
                    ' mDate is the local time at which each record is processed, not a value from
                    ' the file. Records in one run can carry slightly different times, and an
                    ' existing row's stamp is overwritten on every import.
                    Dim vMDate As DateTime = Now() '// mDate
                    vDataRow("mDate") = vMDate
                    vDataRow("mDateOnly") = vMDate.Date

                    If vNewRow = True Then
                        FdtAcCARBrandMaster.Rows.Add(vDataRow)
                    End If

                End While

            End Using
        End Using

        Return vFileRowCount

    End Function

    ''' <summary>
    ''' Merges a category-master CSV into FdtAcCARCategoryMaster with the same find-or-add pattern.
    ''' Unlike the site and brand imports, every text field here is trimmed before storing.
    ''' </summary>
    Public Function DoImportFile_AcCARCategoryMaster(paramCSVFileName As String) As Integer

        Dim vFileRowCount As Integer = 0

        Using vStreamReader As New StreamReader(paramCSVFileName)
            Using vCsvReader As New CsvReader(vStreamReader, FCsvConfig)

                While vCsvReader.Read

                    vFileRowCount += 1

                    Dim vDataRow As DataRow

                    vDataRow = FdtAcCARCategoryMaster.Rows.Find(vCsvReader.GetField(0).Trim)

                    Dim vNewRow As Boolean = False
                    If vDataRow Is Nothing Then
                        vNewRow = True
                        vDataRow = FdtAcCARCategoryMaster.NewRow
                        vDataRow("AcStockCategoryID") = vCsvReader.GetField(0).Trim '// AcStockCategoryID
                    End If

                    vDataRow("AcStockCategoryDesc") = vCsvReader.GetField(1).Trim() '// AcStockCategoryDesc Column2
                    vDataRow("SubCategoryLongDesc") = vCsvReader.GetField(2).Trim() '// SubCategoryLongDesc Column3
                    vDataRow("CategoryID") = vCsvReader.GetField(3).Trim() '// CategoryID Column4
                    vDataRow("CategoryDesc") = vCsvReader.GetField(4).Trim() '// CategoryDesc Column5
                    vDataRow("DivisionID") = vCsvReader.GetField(5).Trim() '// DivisionID Column6
                    vDataRow("DivisionDesc") = vCsvReader.GetField(6).Trim() '// DivisionDesc Column7
                    vDataRow("BusinessUnitID") = vCsvReader.GetField(7).Trim() '// BusinessUnitID Column8
                    vDataRow("BusinessUnitDesc") = vCsvReader.GetField(8).Trim() '// BusinessUnitDesc Column9
                    ' The import time is stamped the same way as in the brand import, so mDateOnly
                    ' is the day the file was processed.
                    Dim vMDate As DateTime = Now() '// mDate
                    vDataRow("mDate") = vMDate
                    vDataRow("mDateOnly") = vMDate.Date

                    If vNewRow = True Then
                        FdtAcCARCategoryMaster.Rows.Add(vDataRow)
                    End If

                End While

            End Using
        End Using

        Return vFileRowCount

    End Function

#End Region

#Region "Saving DataTable To Database"

    ''' <summary>
    ''' Replaces the contents of the AcCARArticleMaster database table with the rows of
    ''' FdtAcCARArticleMaster and returns True on success. It truncates first, then sends one EXEC
    ''' of pfImportAcCARArticleMasterAddNewUpdateExists per row, grouped into multi-statement
    ''' batches. On any exception, the message goes to paramErrorLog and False is returned; on
    ''' success paramErrorLog is left as the caller passed it. No transaction spans the truncate and
    ''' the batches, so a failure partway leaves the table holding only the batches that already
    ''' ran.
    ''' </summary>
    Public Function DoSaveToDatabase_AcCARArticleMaster(ByRef paramErrorLog As String) As Boolean

        Dim vResult As Boolean = False

        Using vConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.FDBConnectionString)
            Try
                vConnection.Open()
                Dim vStringBuilder As StringBuilder = New StringBuilder
                ' The counter starts at 1 so the Mod test fires after exactly BATCH_COMMIT_COUNT
                ' statements have been appended, not on the first row.
                Dim vDataCount As Integer = 1

                Dim vCommandSQL As String

                ' AcceptChanges commits pending edits in the DataTable only, removing rows marked
                ' deleted; it sends nothing to the database.
                FdtAcCARArticleMaster.AcceptChanges()

                '// Truncate the table before import
                vCommandSQL = "TRUNCATE TABLE AcCARArticleMaster"

                ' The truncate runs before any row is sent, even when the DataTable is empty, in
                ' which case the database table simply ends up empty.
                Dim vSQLCmd As New SqlClient.SqlCommand(vCommandSQL, vConnection)
                With vSQLCmd
                    .CommandType = CommandType.Text
                    .CommandTimeout = COMMAND_TIME_OUT
                    .ExecuteNonQuery()
                End With

                Dim vDataRowArray() As DataRow

                ' An empty filter selects every current row. Sorting by mDateOnly, mDate, then
                ' AcStockID sends rows oldest first, with ties broken by key, so the stored
                ' procedure receives them in modification order.
                vDataRowArray = FdtAcCARArticleMaster.Select("", "mDateOnly, mDate, AcStockID")

                For Each vDataRow As DataRow In vDataRowArray
                    ' SymeTra takes a template whose @name#suffix markers are filled by
                    ' SetParameter calls of the same name. The suffix follows the kind of value
                    ' passed: strings with #s, dates with #d and #t. A new instance is built for
                    ' every row.
                    Dim vSymeTra As New SymeTra("EXEC pfImportAcCARArticleMasterAddNewUpdateExists @AcStockID#s, @articleDescription#s, @deptID#s, @paymentType#s, @mDate#d, @mDateOnly#t, @SubCategory#s, @BrandID#s, @BlueOceanItem#s, @OwnBrand#s, @BigCutItem#s, @ArticleType#s, @ArticleTypeDescription#s, @TaxIndicator#s ")
                    ' ToString turns a DBNull column into an empty string. Convert.ToDateTime on a
                    ' DBNull mDate or mDateOnly throws instead, ending the save through the Catch.
                    vSymeTra.SetParameter("AcStockID", vDataRow("AcStockID").ToString(), True)
                    vSymeTra.SetParameter("articleDescription", vDataRow("articleDescription").ToString(), True)
                    vSymeTra.SetParameter("deptID", vDataRow("deptID").ToString(), True)
                    vSymeTra.SetParameter("paymentType", vDataRow("paymentType").ToString(), True)
                    vSymeTra.SetParameter("mDate", Convert.ToDateTime(vDataRow("mDate")))
                    vSymeTra.SetParameter("mDateOnly", Convert.ToDateTime(vDataRow("mDateOnly")))
                    vSymeTra.SetParameter("SubCategory", vDataRow("SubCategory").ToString(), True)
                    vSymeTra.SetParameter("BrandID", vDataRow("BrandID").ToString(), True)
                    vSymeTra.SetParameter("BlueOceanItem", vDataRow("BlueOceanItem").ToString(), True)
                    vSymeTra.SetParameter("OwnBrand", vDataRow("OwnBrand").ToString(), True)
                    vSymeTra.SetParameter("BigCutItem", vDataRow("BigCutItem").ToString(), True)
                    vSymeTra.SetParameter("ArticleType", vDataRow("ArticleType").ToString(), True)
                    vSymeTra.SetParameter("ArticleTypeDescription", vDataRow("ArticleTypeDescription").ToString(), True)
                    vSymeTra.SetParameter("TaxIndicator", vDataRow("TaxIndicator").ToString(), True)


                    ' GenerateScript(False) returns the filled statement as text. Each statement
                    ' goes on its own line, so a batch is one script of many EXEC calls sent in a
                    ' single ExecuteNonQuery.
                    vStringBuilder.AppendLine(vSymeTra.GenerateScript(False))

                    '// Commit Every BATCH_COMMIT_COUNT Lines
                    If vDataCount Mod BATCH_COMMIT_COUNT = 0 Then

                        ' The batch uses the same connection and timeout as the truncate, so the
                        ' whole save holds a single open connection.
                        Dim vSQLCommand As New SqlClient.SqlCommand(vStringBuilder.ToString, vConnection)
                        With vSQLCommand
                            .CommandType = CommandType.Text
                            .CommandTimeout = COMMAND_TIME_OUT
                            .ExecuteNonQuery()
                        End With

                        ' Setting Length to 0 empties the builder for the next batch while keeping
                        ' its allocated capacity.
                        vStringBuilder.Length = 0
                    End If

                    vDataCount += 1
                Next

                '// Commit Remaining Lines
                If vStringBuilder.Length > 0 Then

                    ' This runs the last partial batch. When the row count is an exact multiple of
                    ' BATCH_COMMIT_COUNT, the builder is already empty and nothing is sent.
                    Dim vSQLCommand As New SqlClient.SqlCommand(vStringBuilder.ToString, vConnection)
                    With vSQLCommand
                        .CommandType = CommandType.Text
                        .CommandTimeout = COMMAND_TIME_OUT
                        .ExecuteNonQuery()
                    End With

                End If

                ' This is reached only when the truncate and every batch have run without an
                ' exception.
                vResult = True

            Catch ex As Exception
                ' Only the message is kept; the stack trace and any inner exception are dropped.
                paramErrorLog = ex.Message
                vResult = False
            Finally
                ' Close in Finally runs before the Using disposes the connection, so the
                ' connection is released on success and on failure alike.
                vConnection.Close()
            End Try
        End Using

        Return vResult

    End Function

    ''' <summary>
    ''' Uses the same truncate-then-batch procedure as the article master save, this time for the
    ''' AcCARArticleDescription table via pfImportAcCARArticleDescriptionAddNewUpdateExists. It
    ''' carries the same error handling and the same partial-write behaviour on failure.
    ''' </summary>
    Public Function DoSaveToDatabase_AcCARArticleDescription(ByRef paramErrorLog As String) As Boolean

        Dim vResult As Boolean = False

        Using vConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.FDBConnectionString)
            Try
                vConnection.Open()
                Dim vStringBuilder As StringBuilder = New StringBuilder
                Dim vDataCount As Integer = 1

                Dim vCommandSQL As String

                FdtAcCARArticleDescription.AcceptChanges()

                '// Truncate the table before import
                vCommandSQL = "TRUNCATE TABLE AcCARArticleDescription"

                Dim vSQLCmd As New SqlClient.SqlCommand(vCommandSQL, vConnection)
                With vSQLCmd
                    .CommandType = CommandType.Text
                    .CommandTimeout = COMMAND_TIME_OUT
                    .ExecuteNonQuery()
                End With

                Dim vDataRowArray() As DataRow

                ' The sort adds AcStockUOMID after AcStockID, so a given article's unit rows sit
                ' next to each other within the same timestamp.
                vDataRowArray = FdtAcCARArticleDescription.Select("", "mDateOnly, mDate, AcStockID, AcStockUOMID")

                For Each vDataRow As DataRow In vDataRowArray
                    ' Only the two date parameters use the date markers; the key, unit and both
                    ' text columns go through ToString, so a DBNull among them is sent as an empty
                    ' string.
                    Dim vSymeTra As New SymeTra("EXEC pfImportAcCARArticleDescriptionAddNewUpdateExists @AcStockID#s, @AcStockUOMID#s, @receiptText#s, @posText#s, @mDate#d, @mDateOnly#t ")
                    vSymeTra.SetParameter("AcStockID", vDataRow("AcStockID").ToString(), True)
                    vSymeTra.SetParameter("AcStockUOMID", vDataRow("AcStockUOMID").ToString(), True)
                    vSymeTra.SetParameter("receiptText", vDataRow("receiptText").ToString(), True)
                    vSymeTra.SetParameter("posText", vDataRow("posText").ToString(), True)
                    vSymeTra.SetParameter("mDate", Convert.ToDateTime(vDataRow("mDate")))
                    vSymeTra.SetParameter("mDateOnly", Convert.ToDateTime(vDataRow("mDateOnly")))

                    vStringBuilder.AppendLine(vSymeTra.GenerateScript(False))

                    '// Commit Every BATCH_COMMIT_COUNT Lines
                    If vDataCount Mod BATCH_COMMIT_COUNT = 0 Then

                        Dim vSQLCommand As New SqlClient.SqlCommand(vStringBuilder.ToString, vConnection)
                        With vSQLCommand
                            .CommandType = CommandType.Text
                            .CommandTimeout = COMMAND_TIME_OUT
                            .ExecuteNonQuery()
                        End With

                        ' The builder is cleared after each executed batch so no statement is sent
                        ' twice.
                        vStringBuilder.Length = 0
                    End If

                    vDataCount += 1
                Next

                '// Commit Remaining Lines
                If vStringBuilder.Length > 0 Then

                    ' This sends whatever remains after the last full batch, skipped when the row
                    ' count is an exact multiple of BATCH_COMMIT_COUNT.
                    Dim vSQLCommand As New SqlClient.SqlCommand(vStringBuilder.ToString, vConnection)
                    With vSQLCommand
                        .CommandType = CommandType.Text
                        .CommandTimeout = COMMAND_TIME_OUT
                        .ExecuteNonQuery()
                    End With

                End If

                vResult = True

            Catch ex As Exception
                ' The error message replaces whatever paramErrorLog held; rows from batches
                ' already executed remain in the table.
                paramErrorLog = ex.Message
                vResult = False
            Finally
                vConnection.Close()
            End Try
        End Using

        Return vResult

    End Function

    ''' <summary>
    ''' Uses the same truncate-then-batch procedure for the AcCARArticleUOM table via
    ''' pfImportAcCARArticleUOMAddNewUpdateExists. This save also sends numeric columns, which are
    ''' stricter about empty values.
    ''' </summary>
    Public Function DoSaveToDatabase_AcCARArticleUOM(ByRef paramErrorLog As String) As Boolean

        Dim vResult As Boolean = False

        Using vConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(Me.FDBConnectionString)
            Try
                vConnection.Open()
                Dim vStringBuilder As StringBuilder = New StringBuilder
                Dim vDataCount As Integer = 1

                Dim vCommandSQL As String

                FdtAcCARArticleUOM.AcceptChanges()

                '// Truncate the table before import
                vCommandSQL = "TRUNCATE TABLE AcCARArticleUOM"

                Dim vSQLCmd As New SqlClient.SqlCommand(vCommandSQL, vConnection)
                With vSQLCmd
                    .CommandType = CommandType.Text
                    .CommandTimeout = COMMAND_TIME_OUT
                    .ExecuteNonQuery()
                End With

                Dim vDataRowArray() As DataRow

                ' Rows are ordered the same way as in the description save, by date, then time,
                ' then article, then unit.
                vDataRowArray = FdtAcCARArticleUOM.Select("", "mDateOnly, mDate, AcStockID, AcStockUOMID")

                For Each vDataRow As DataRow In vDataRowArray
                    ' Numeric values use the #n marker and are passed as Decimal; text and dates
                    ' follow the same markers as in the other saves.
                    Dim vSymeTra As New SymeTra("EXEC pfImportAcCARArticleUOMAddNewUpdateExists @AcStockID#s, @AcStockUOMID#s, @Numerator#n, @Denominator#n, @AcStockUOMIDBaseID#s, @mDate#d, @mDateOnly#t, @StockUOMRate#n, @StockWeight#n, @AcStockUOMIDWeight#s, @StockDimensionLength#n, @StockDimensionWidth#n, @StockDimensionHeight#n, @AcStockUOMIDDimension#s, @StockVolume#n, @AcStockUOMIDVolume#s ")
                    vSymeTra.SetParameter("AcStockID", vDataRow("AcStockID").ToString(), True)
                    vSymeTra.SetParameter("AcStockUOMID", vDataRow("AcStockUOMID").ToString(), True)
                    ' Convert.ToDecimal throws on a DBNull column, so every numeric column here
                    ' must hold a value in every row. A failure lands in the Catch, with earlier
                    ' batches already written to the table.
                    vSymeTra.SetParameter("Numerator", Convert.ToDecimal(vDataRow("Numerator")))
                    vSymeTra.SetParameter("Denominator", Convert.ToDecimal(vDataRow("Denominator")))
                    vSymeTra.SetParameter("AcStockUOMIDBaseID", vDataRow("AcStockUOMIDBaseID").ToString(), True)
                    vSymeTra.SetParameter("mDate", Convert.ToDateTime(vDataRow("mDate")))
                    vSymeTra.SetParameter("mDateOnly", Convert.ToDateTime(vDataRow("mDateOnly")))
                    vSymeTra.SetParameter("StockUOMRate", Convert.ToDecimal(vDataRow("StockUOMRate")))
                    vSymeTra.SetParameter("StockWeight", Convert.ToDecimal(vDataRow("StockWeight")))
                    vSymeTra.SetParameter("AcStockUOMIDWeight", vDataRow("AcStockUOMIDWeight").ToString(), True)
                    vSymeTra.SetParameter("StockDimensionLength", Convert.ToDecimal(vDataRow("StockDimensionLength")))
                    vSymeTra.SetParameter("StockDimensionWidth", Convert.ToDecimal(vDataRow("StockDimensionWidth")))
                    vSymeTra.SetParameter("StockDimensionHeight", Convert.ToDecimal(vDataRow("StockDimensionHeight")))
                    vSymeTra.SetParameter("AcStockUOMIDDimension", vDataRow("AcStockUOMIDDimension").ToString(), True)
                    vSymeTra.SetParameter("StockVolume", Convert.ToDecimal(vDataRow("StockVolume")))
                    vSymeTra.SetParameter("AcStockUOMIDVolume", vDataRow("AcStockUOMIDVolume").ToString(), True)

                    vStringBuilder.AppendLine(vSymeTra.GenerateScript(False))

                    '// Commit Every BATCH_COMMIT_COUNT Lines
                    If vDataCount Mod BATCH_COMMIT_COUNT = 0 Then

                        Dim vSQLCommand As New SqlClient.SqlCommand(vStringBuilder.ToString, vConnection)
                        With vSQLCommand
                            .CommandType = CommandType.Text
                            .CommandTimeout = COMMAND_TIME_OUT
                            .ExecuteNonQuery()
                        End With

                        ' Clearing the builder after each execution keeps every batch at most
                        ' BATCH_COMMIT_COUNT statements long.
                        vStringBuilder.Length = 0
                    End If

                    vDataCount += 1
                Next

                '// Commit Remaining Lines
                If vStringBuilder.Length > 0 Then

                    ' This runs the final partial batch of unit rows on the same connection.
                    Dim vSQLCommand As New SqlClient.SqlCommand(vStringBuilder.ToString, vConnection)
                    With vSQLCommand
                        .CommandType = CommandType.Text
                        .CommandTimeout = COMMAND_TIME_OUT
                        .ExecuteNonQuery()
                    End With

                End If

                vResult = True

            Catch ex As Exception
                ' Only the exception message reaches the caller, and the function then returns
                ' False.
                paramErrorLog = ex.Message
                vResult = False
            Finally
                vConnection.Close()
            End Try
        End Using

        ' The result is True only when the truncate and every batch have run.
        Return vResult

    End Function


#End Region

End Class

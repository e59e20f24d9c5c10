' Loads promotion CSV files into six in-memory DataTables held in fields of the class: a header
' table, a buy-item table and a get-item table, each in a bulk and a delta form. Every function
' opens the given file with CsvHelper using the shared FCsvConfig, walks the records in order, and
' upserts each one. The leading key fields are trimmed and looked up with Rows.Find; a matching
' row is overwritten in place, and a missing row is built, filled and only then added. The target
' tables need primary keys whose columns match the key fields in count and order, or Rows.Find
' throws. Any conversion failure stops the import with an exception, and rows already applied stay
' in the table.
Imports System.Data
Imports CsvHelper
Imports System.IO
Imports CsvHelper.Configuration
Imports Newtonsoft.Json
Imports System.Web.Services
Imports OApp = SmartAccLibrary.VbCore.AppBase
Imports OUtl = SmartAccLibrary.VbCore.UtilProc
Imports OTxt = SmartAccLibrary.VbCore.TextProc
Imports OCsv = SmartAccLibrary.VbCore.CsvProc
Imports OCfg = SmartAccLibrary.VbCore.CfgProc
Imports OAgd = SmartAccLibrary.VbCore.AppGuiDev
Imports OGrd = SmartAccLibrary.VbCore.GridProc
Imports CDev = SmartAccLibrary.CDev.CDevCore
Imports CImp = SmartAccLibrary.CImp.CImpCore
Imports CPos = SmartAccLibrary.CmcPos.CPosCore
Imports COth = SmartAccLibrary.COth.COthCore
Imports CImpExp = SmartAccLibrary.CImpExp.ImpExpCore
Imports CUtl = SmartAccLibrary.CUtl.CUtlCore
Imports CComm = SmartAccLibrary.CComm.CCommCore
Imports CWBL = SmartAccLibrary.CWebBL.ClsWebBL

Imports DevExpress.XtraBars
Imports DevExpress.XtraBars.Docking
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraWizard
Imports System.IO.Compression
Imports FlexCel.Core
Imports FlexCel.Report
Imports SmartAccLibrary
Imports MailBee
Imports MailBee.Mime
Imports MailBee.SmtpMail
Imports MailBee.ImapMail
Imports ComponentPro.FileSystem.Paths
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports ComponentPro.IO
Imports ComponentPro.Sftp
Imports Stimulsoft.Report
Imports ComponentPro.Net
Imports ComponentPro
Imports ComponentPro.Compression.Zip
Imports System.Xml.Serialization
Imports ComponentPro.Compression
Imports ComponentPro.IO.Constants
Imports System.Configuration
Imports oDec = SmartAccLibrary.VbCore.DecProc
Imports oReg = SmartAccLibrary.VbCore.RegProc
Imports System.Reflection
Imports System.Web
Imports BoostApiSDK
Imports DevExpress.XtraSpreadsheet.Model
Imports System.ComponentModel.DataAnnotations

Partial Public Class CaringSAPManager


#Region "AR Promotion Import"

    ''' <summary>
    ''' Upserts header records keyed by BonusBuyNumber and AcLocationID into
    ''' FdtAcCARPromoHeaderBulk. Dates arrive as eight-digit yyyyMMdd text and times as six-digit
    ''' HHmmss text. They are cut up by position rather than parsed with a format string, so a value
    ''' that is too short or has separators throws from Substring or CInt and stops the rest of the
    ''' file.
    ''' </summary>
    Public Function DoImportFile_AcCARPromoHeaderBulk(ByVal paramCSVFileName As String) As Integer
        Dim Li_Result As Integer = 0
        ' Both Using blocks dispose the CSV reader and the file even when a record fails to
        ' convert, so the file is released before the exception reaches the caller.
        Using lFileReader = New StreamReader(paramCSVFileName)
            Using lReader = New CsvReader(lFileReader, FCsvConfig)

                ' Read advances one record at a time and returns False at end of file. Whether a
                ' header line is skipped depends on FCsvConfig, not on this loop.
                While (lReader.Read())
                    ' Counts every record read, whether it adds a row or updates one, so a key
                    ' repeated in the file is counted each time it appears.
                    Li_Result = Li_Result + 1
                    ' Only the key fields are trimmed, so ' 100' and '100' find the same row,
                    ' while the other text columns keep any spaces from the file. The array order
                    ' must match the table's primary-key column order.
                    Dim lDataKey As Object() = {lReader.GetField(0).Trim, lReader.GetField(1).Trim}
                    ' Find also sees rows added earlier in this same loop, so when a file repeats
                    ' a key, the last record's values win.
                    Dim ldr As DataRow = FdtAcCARPromoHeaderBulk.Rows.Find(lDataKey)
                    Dim lIsNew As Boolean = False

                    ' The new row stays detached until Rows.Add at the end of the loop body. The
                    ' table's constraints are therefore checked once, against the fully filled
                    ' row, rather than against a half-built one.
                    If ldr Is Nothing Then
                        lIsNew = True
                        ldr = FdtAcCARPromoHeaderBulk.NewRow
                        ' Key columns are written only on new rows; an existing row already holds
                        ' the same trimmed values, because that is how Find matched it.
                        ldr.Item("BonusBuyNumber") = lReader.GetField(0).Trim
                        ldr.Item("AcLocationID") = lReader.GetField(1).Trim
                    End If

                    With ldr
                        .Item("BonusBuyDescription") = lReader.GetField(2)
                        .Item("BonusBuyProfile") = lReader.GetField(3)

                        Dim ls_StartDate As String = lReader.GetField(4)
                        Dim ls_EndDate As String = lReader.GetField(5)

                        ' Characters 0-3 give the year, 4-5 the month and 6-7 the day, and CInt
                        ' turns '03' into 3. A month of 13 or a day past the end of its month
                        ' makes the Date constructor throw.
                        .Item("StartDate") = New Date(CInt(ls_StartDate.Substring(0, 4)), CInt(ls_StartDate.Substring(4, 2)), CInt(ls_StartDate.Substring(6, 2)))
                        .Item("EndDate") = New Date(CInt(ls_EndDate.Substring(0, 4)), CInt(ls_EndDate.Substring(4, 2)), CInt(ls_EndDate.Substring(6, 2)))

                        .Item("ActiveStatus") = lReader.GetField(6)
                        .Item("AcCurrencyID") = lReader.GetField(7)
                        ' MinValue and MaxLimit are assigned as raw strings, so any conversion
                        ' comes from the DataColumn type declared on the table.
                        .Item("MinValue") = lReader.GetField(8)
                        .Item("MaxLimit") = lReader.GetField(9)
                        ' The field order crosses here: field 11 feeds StoreWide_indic and field
                        ' 10 feeds PromoHeaderID. The file layout is therefore not a straight
                        ' left-to-right match with the column list.
                        .Item("StoreWide_indic") = lReader.GetField(11)
                        .Item("PromoHeaderID") = lReader.GetField(10)
                        .Item("PromoHeaderDesc") = lReader.GetField(12)
                        .Item("PromoMasterID") = lReader.GetField(13)
                        .Item("PromoMasterDesc") = lReader.GetField(14)


                        'Get string value for creation and change date and time.
                        Dim ls_CreationDate As String = lReader.GetField(15)
                        Dim ls_CreationTime As String = lReader.GetField(16)
                        Dim ls_ChangeDate As String = lReader.GetField(17)
                        Dim ls_ChangeTime As String = lReader.GetField(18)

                        'Add the date and time data and assign to CreationDate, CreationTime, ChangeDate and ChangeTime columns.
                        Dim ldt_CreationDate As Date
                        Dim ldt_ChangeDate As Date
                        Dim lts_CreationTime As TimeSpan
                        Dim lts_ChangeTime As TimeSpan
                        Dim ldt_CreationDateTime As Date
                        Dim ldt_ChangeDateTime As Date

                        ' The date-only values come from the same eight-digit slicing as StartDate
                        ' and EndDate above.
                        ldt_CreationDate = New Date(CInt(ls_CreationDate.Substring(0, 4)), CInt(ls_CreationDate.Substring(4, 2)), CInt(ls_CreationDate.Substring(6, 2)))
                        ldt_ChangeDate = New Date(CInt(ls_ChangeDate.Substring(0, 4)), CInt(ls_ChangeDate.Substring(4, 2)), CInt(ls_ChangeDate.Substring(6, 2)))
                        ' Times are read as HHmmss, so '143005' gives 14 hours, 30 minutes and 5
                        ' seconds. The TimeSpan constructor accepts hours above 23, so '250000'
                        ' becomes a 25-hour span here, while the same text makes the combined Date
                        ' built below throw.
                        lts_CreationTime = New TimeSpan(CInt(ls_CreationTime.Substring(0, 2)), CInt(ls_CreationTime.Substring(2, 2)), CInt(ls_CreationTime.Substring(4, 2)))
                        lts_ChangeTime = New TimeSpan(CInt(ls_ChangeTime.Substring(0, 2)), CInt(ls_ChangeTime.Substring(2, 2)), CInt(ls_ChangeTime.Substring(4, 2)))
                        ' The combined value is rebuilt from the raw strings instead of adding the
                        ' TimeSpan to the date. For valid input, CreationDate, CreationTime and
                        ' CreationDateTime therefore describe the same moment.
                        ldt_CreationDateTime = New Date(CInt(ls_CreationDate.Substring(0, 4)), CInt(ls_CreationDate.Substring(4, 2)), CInt(ls_CreationDate.Substring(6, 2)), CInt(ls_CreationTime.Substring(0, 2)), CInt(ls_CreationTime.Substring(2, 2)), CInt(ls_CreationTime.Substring(4, 2)))
                        ldt_ChangeDateTime = New Date(CInt(ls_ChangeDate.Substring(0, 4)), CInt(ls_ChangeDate.Substring(4, 2)), CInt(ls_ChangeDate.Substring(6, 2)), CInt(ls_ChangeTime.Substring(0, 2)), CInt(ls_ChangeTime.Substring(2, 2)), CInt(ls_ChangeTime.Substring(4, 2)))

                        .Item("CreationDate") = ldt_CreationDate
                        .Item("CreationTime") = lts_CreationTime
                        .Item("ChangeDate") = ldt_ChangeDate
                        .Item("ChangeTime") = lts_ChangeTime
                        .Item("CreationDateTime") = ldt_CreationDateTime
                        .Item("ChangeDateTime") = ldt_ChangeDateTime

                        ' Parser.Count is the number of fields in the current record, which lets
                        ' records with the shorter layout still import. When it is at least 20,
                        ' fields 19 through 24 are read.
                        If lReader.Parser.Count >= 20 Then
                            .Item("AutoApply") = lReader.GetField(19)
                            .Item("NonCoExist") = lReader.GetField(20)
                            .Item("Member") = lReader.GetField(21)
                            .Item("TierPricing") = lReader.GetField(22)
                            .Item("StampPromotion") = lReader.GetField(23)
                            .Item("StampPromoCampaignID") = lReader.GetField(24)
                        Else
                            ' Short records set these six columns to empty strings instead of
                            ' leaving them untouched. An existing row updated from a short record
                            ' therefore loses any values it had for them.
                            .Item("AutoApply") = String.Empty
                            .Item("NonCoExist") = String.Empty
                            .Item("Member") = String.Empty
                            .Item("TierPricing") = String.Empty
                            .Item("StampPromotion") = String.Empty
                            .Item("StampPromoCampaignID") = String.Empty
                        End If

                    End With

                    ' Existing rows were already changed in place, so only the detached new row
                    ' needs adding.
                    If lIsNew Then
                        FdtAcCARPromoHeaderBulk.Rows.Add(ldr)
                    End If
                End While
            End Using
        End Using

        ' The count equals rows added plus rows updated. An exception ends the function before
        ' this line, so no partial count is returned.
        Return Li_Result
    End Function

    ''' <summary>
    ''' Upserts buy-item records into FdtAcCARPromoBuyItemsBulk with a four-part key:
    ''' BonusBuyNumber, AcLocationID, AcStockID and AcStockUOMID. The same stock can appear once for
    ''' each unit of measure within a promotion and location.
    ''' </summary>
    Public Function DoImportFile_AcCARPromoBuyItemsBulk(ByVal paramCSVFileName As String) As Integer
        Dim Li_Result As Integer = 0
        Using lFileReader = New StreamReader(paramCSVFileName)
            Using lReader = New CsvReader(lFileReader, FCsvConfig)

                While (lReader.Read())
                    Li_Result = Li_Result + 1
                    ' All four key parts are trimmed, and their order must match the table's
                    ' primary-key columns.
                    Dim lDataKey As Object() = {lReader.GetField(0).Trim, lReader.GetField(1).Trim, lReader.GetField(2).Trim, lReader.GetField(3).Trim}
                    Dim ldr As DataRow = FdtAcCARPromoBuyItemsBulk.Rows.Find(lDataKey)
                    Dim lIsNew As Boolean = False

                    ' As in the header import, a new row gets its trimmed keys now and joins the
                    ' table only after the other columns are filled.
                    If ldr Is Nothing Then
                        lIsNew = True
                        ldr = FdtAcCARPromoBuyItemsBulk.NewRow
                        ldr.Item("BonusBuyNumber") = lReader.GetField(0).Trim
                        ldr.Item("AcLocationID") = lReader.GetField(1).Trim
                        ldr.Item("AcStockID") = lReader.GetField(2).Trim
                        ldr.Item("AcStockUOMID") = lReader.GetField(3).Trim
                    End If

                    With ldr
                        ' Convert.ToDecimal parses with the current culture, so '1.5' and '1,5'
                        ' can be read differently on differently configured machines. An empty
                        ' field throws FormatException.
                        .Item("Quantity") = Convert.ToDecimal(lReader.GetField(4))
                        ' The remaining fields are stored as raw strings without trimming.
                        .Item("PrerequisiteType") = lReader.GetField(5)
                        .Item("AcStockGroupID") = lReader.GetField(6)
                        .Item("LinkCategory") = lReader.GetField(7)
                    End With

                    ' Only a row created in this pass is added; a found row was edited where it
                    ' sits.
                    If lIsNew Then
                        FdtAcCARPromoBuyItemsBulk.Rows.Add(ldr)
                    End If
                End While
            End Using
        End Using

        ' Returns every record read, whether it was new or an update.
        Return Li_Result
    End Function

    ''' <summary>
    ''' Does the same upsert as the buy-item import, against FdtAcCARPromoGetItemsBulk, with two
    ''' extra fields: DiscountType at position 5 and DiscountValue at position 6. These shift
    ''' PrerequisiteType, AcStockGroupID and LinkCategory to positions 7 through 9.
    ''' </summary>
    Public Function DoImportFile_AcCARPromoGetItemsBulk(ByVal paramCSVFileName As String) As Integer
        Dim Li_Result As Integer = 0
        Using lFileReader = New StreamReader(paramCSVFileName)
            Using lReader = New CsvReader(lFileReader, FCsvConfig)

                While (lReader.Read())
                    Li_Result = Li_Result + 1
                    ' Same four-part trimmed key as the buy items, so one stock and unit of
                    ' measure maps to a single row for each promotion and location.
                    Dim lDataKey As Object() = {lReader.GetField(0).Trim, lReader.GetField(1).Trim, lReader.GetField(2).Trim, lReader.GetField(3).Trim}
                    Dim ldr As DataRow = FdtAcCARPromoGetItemsBulk.Rows.Find(lDataKey)
                    Dim lIsNew As Boolean = False

                    If ldr Is Nothing Then
                        lIsNew = True
                        ldr = FdtAcCARPromoGetItemsBulk.NewRow
                        ldr.Item("BonusBuyNumber") = lReader.GetField(0).Trim
                        ldr.Item("AcLocationID") = lReader.GetField(1).Trim
                        ldr.Item("AcStockID") = lReader.GetField(2).Trim
                        ldr.Item("AcStockUOMID") = lReader.GetField(3).Trim
                    End If

                    With ldr
                        ' Quantity is converted with the current culture, and an empty field
                        ' throws before the row is added.
                        .Item("Quantity") = Convert.ToDecimal(lReader.GetField(4))
                        .Item("DiscountType") = lReader.GetField(5)
                        ' DiscountValue goes through the same conversion as Quantity, so both
                        ' numeric fields must be present and in the machine's number format.
                        .Item("DiscountValue") = Convert.ToDecimal(lReader.GetField(6))
                        .Item("PrerequisiteType") = lReader.GetField(7)
                        .Item("AcStockGroupID") = lReader.GetField(8)
                        .Item("LinkCategory") = lReader.GetField(9)
                    End With

                    ' A new row reaches the table only after both decimal conversions have
                    ' succeeded, so a failed record leaves no half-filled row behind.
                    If lIsNew Then
                        FdtAcCARPromoGetItemsBulk.Rows.Add(ldr)
                    End If
                End While
            End Using
        End Using

        ' Returns the number of records read from the file.
        Return Li_Result
    End Function

    ''' <summary>
    ''' Uses the same parsing and upsert as the bulk header import, writing to
    ''' FdtAcCARPromoHeaderDelta instead. Any change to the field layout has to be made in both
    ''' functions to keep them matching.
    ''' </summary>
    Public Function DoImportFile_AcCARPromoHeaderDelta(ByVal paramCSVFileName As String) As Integer
        Dim Li_Result As Integer = 0
        Using lFileReader = New StreamReader(paramCSVFileName)
            Using lReader = New CsvReader(lFileReader, FCsvConfig)

                While (lReader.Read())
                    Li_Result = Li_Result + 1
                    ' Same two-part trimmed key as the bulk header, in the table's primary-key
                    ' order.
                    Dim lDataKey As Object() = {lReader.GetField(0).Trim, lReader.GetField(1).Trim}
                    Dim ldr As DataRow = FdtAcCARPromoHeaderDelta.Rows.Find(lDataKey)
                    Dim lIsNew As Boolean = False

                    If ldr Is Nothing Then
                        lIsNew = True
                        ldr = FdtAcCARPromoHeaderDelta.NewRow
                        ldr.Item("BonusBuyNumber") = lReader.GetField(0).Trim
                        ldr.Item("AcLocationID") = lReader.GetField(1).Trim
                    End If

                    With ldr
                        .Item("BonusBuyDescription") = lReader.GetField(2)
                        .Item("BonusBuyProfile") = lReader.GetField(3)

                        Dim ls_StartDate As String = lReader.GetField(4)
                        Dim ls_EndDate As String = lReader.GetField(5)

                        ' Start and end dates are eight-digit yyyyMMdd text, as in the bulk header
                        ' import.
                        .Item("StartDate") = New Date(CInt(ls_StartDate.Substring(0, 4)), CInt(ls_StartDate.Substring(4, 2)), CInt(ls_StartDate.Substring(6, 2)))
                        .Item("EndDate") = New Date(CInt(ls_EndDate.Substring(0, 4)), CInt(ls_EndDate.Substring(4, 2)), CInt(ls_EndDate.Substring(6, 2)))

                        .Item("ActiveStatus") = lReader.GetField(6)
                        .Item("AcCurrencyID") = lReader.GetField(7)
                        .Item("MinValue") = lReader.GetField(8)
                        .Item("MaxLimit") = lReader.GetField(9)
                        .Item("StoreWide_indic") = lReader.GetField(11)
                        .Item("PromoHeaderID") = lReader.GetField(10)
                        .Item("PromoHeaderDesc") = lReader.GetField(12)
                        .Item("PromoMasterID") = lReader.GetField(13)
                        .Item("PromoMasterDesc") = lReader.GetField(14)


                        'Get string value for creation and change date and time.
                        Dim ls_CreationDate As String = lReader.GetField(15)
                        Dim ls_CreationTime As String = lReader.GetField(16)
                        Dim ls_ChangeDate As String = lReader.GetField(17)
                        Dim ls_ChangeTime As String = lReader.GetField(18)

                        'Add the date and time data and assign to CreationDate, CreationTime, ChangeDate and ChangeTime columns.
                        Dim ldt_CreationDate As Date
                        Dim ldt_ChangeDate As Date
                        Dim lts_CreationTime As TimeSpan
                        Dim lts_ChangeTime As TimeSpan
                        Dim ldt_CreationDateTime As Date
                        Dim ldt_ChangeDateTime As Date

                        ' Creation and change values use the same positional slicing: yyyyMMdd for
                        ' dates and HHmmss for times.
                        ldt_CreationDate = New Date(CInt(ls_CreationDate.Substring(0, 4)), CInt(ls_CreationDate.Substring(4, 2)), CInt(ls_CreationDate.Substring(6, 2)))
                        ldt_ChangeDate = New Date(CInt(ls_ChangeDate.Substring(0, 4)), CInt(ls_ChangeDate.Substring(4, 2)), CInt(ls_ChangeDate.Substring(6, 2)))
                        lts_CreationTime = New TimeSpan(CInt(ls_CreationTime.Substring(0, 2)), CInt(ls_CreationTime.Substring(2, 2)), CInt(ls_CreationTime.Substring(4, 2)))
                        lts_ChangeTime = New TimeSpan(CInt(ls_ChangeTime.Substring(0, 2)), CInt(ls_ChangeTime.Substring(2, 2)), CInt(ls_ChangeTime.Substring(4, 2)))
                        ldt_CreationDateTime = New Date(CInt(ls_CreationDate.Substring(0, 4)), CInt(ls_CreationDate.Substring(4, 2)), CInt(ls_CreationDate.Substring(6, 2)), CInt(ls_CreationTime.Substring(0, 2)), CInt(ls_CreationTime.Substring(2, 2)), CInt(ls_CreationTime.Substring(4, 2)))
                        ldt_ChangeDateTime = New Date(CInt(ls_ChangeDate.Substring(0, 4)), CInt(ls_ChangeDate.Substring(4, 2)), CInt(ls_ChangeDate.Substring(6, 2)), CInt(ls_ChangeTime.Substring(0, 2)), CInt(ls_ChangeTime.Substring(2, 2)), CInt(ls_ChangeTime.Substring(4, 2)))

                        .Item("CreationDate") = ldt_CreationDate
                        .Item("CreationTime") = lts_CreationTime
                        .Item("ChangeDate") = ldt_ChangeDate
                        .Item("ChangeTime") = lts_ChangeTime
                        .Item("CreationDateTime") = ldt_CreationDateTime
                        .Item("ChangeDateTime") = ldt_ChangeDateTime

                        ' Records with fewer than 20 fields get empty strings in the six trailing
                        ' columns, replacing any earlier values on an existing row.
                        If lReader.Parser.Count >= 20 Then
                            .Item("AutoApply") = lReader.GetField(19)
                            .Item("NonCoExist") = lReader.GetField(20)
                            .Item("Member") = lReader.GetField(21)
                            .Item("TierPricing") = lReader.GetField(22)
                            .Item("StampPromotion") = lReader.GetField(23)
                            .Item("StampPromoCampaignID") = lReader.GetField(24)
                        Else
                            .Item("AutoApply") = String.Empty
                            .Item("NonCoExist") = String.Empty
                            .Item("Member") = String.Empty
                            .Item("TierPricing") = String.Empty
                            .Item("StampPromotion") = String.Empty
                            .Item("StampPromoCampaignID") = String.Empty
                        End If

                    End With

                    ' Only a newly built row is added here; a matched row was updated in place.
                    If lIsNew Then
                        FdtAcCARPromoHeaderDelta.Rows.Add(ldr)
                    End If
                End While
            End Using
        End Using

        ' The count includes updates and repeated keys.
        Return Li_Result
    End Function

    ''' <summary>
    ''' Mirrors the bulk buy-item import but fills FdtAcCARPromoBuyItemsDelta. The key, the field
    ''' positions and the Quantity conversion are identical.
    ''' </summary>
    Public Function DoImportFile_AcCARPromoBuyItemsDelta(ByVal paramCSVFileName As String) As Integer
        Dim Li_Result As Integer = 0
        Using lFileReader = New StreamReader(paramCSVFileName)
            Using lReader = New CsvReader(lFileReader, FCsvConfig)

                While (lReader.Read())
                    Li_Result = Li_Result + 1
                    ' Four trimmed key parts, in the table's primary-key order.
                    Dim lDataKey As Object() = {lReader.GetField(0).Trim, lReader.GetField(1).Trim, lReader.GetField(2).Trim, lReader.GetField(3).Trim}
                    Dim ldr As DataRow = FdtAcCARPromoBuyItemsDelta.Rows.Find(lDataKey)
                    Dim lIsNew As Boolean = False

                    If ldr Is Nothing Then
                        lIsNew = True
                        ldr = FdtAcCARPromoBuyItemsDelta.NewRow
                        ldr.Item("BonusBuyNumber") = lReader.GetField(0).Trim
                        ldr.Item("AcLocationID") = lReader.GetField(1).Trim
                        ldr.Item("AcStockID") = lReader.GetField(2).Trim
                        ldr.Item("AcStockUOMID") = lReader.GetField(3).Trim
                    End If

                    With ldr
                        ' Quantity is a culture-sensitive decimal conversion, and an empty field
                        ' throws FormatException.
                        .Item("Quantity") = Convert.ToDecimal(lReader.GetField(4))
                        .Item("PrerequisiteType") = lReader.GetField(5)
                        .Item("AcStockGroupID") = lReader.GetField(6)
                        .Item("LinkCategory") = lReader.GetField(7)
                    End With

                    If lIsNew Then
                        FdtAcCARPromoBuyItemsDelta.Rows.Add(ldr)
                    End If
                End While
            End Using
        End Using

        ' Returns the number of records read.
        Return Li_Result
    End Function

    ''' <summary>
    ''' Mirrors the bulk get-item import but fills FdtAcCARPromoGetItemsDelta, with the same
    ''' ten-field layout and the same decimal conversions.
    ''' </summary>
    Public Function DoImportFile_AcCARPromoGetItemsDelta(ByVal paramCSVFileName As String) As Integer
        Dim Li_Result As Integer = 0
        Using lFileReader = New StreamReader(paramCSVFileName)
            Using lReader = New CsvReader(lFileReader, FCsvConfig)

                While (lReader.Read())
                    Li_Result = Li_Result + 1
                    ' Same four-part trimmed key as the other item tables.
                    Dim lDataKey As Object() = {lReader.GetField(0).Trim, lReader.GetField(1).Trim, lReader.GetField(2).Trim, lReader.GetField(3).Trim}
                    Dim ldr As DataRow = FdtAcCARPromoGetItemsDelta.Rows.Find(lDataKey)
                    Dim lIsNew As Boolean = False

                    If ldr Is Nothing Then
                        lIsNew = True
                        ldr = FdtAcCARPromoGetItemsDelta.NewRow
                        ldr.Item("BonusBuyNumber") = lReader.GetField(0).Trim
                        ldr.Item("AcLocationID") = lReader.GetField(1).Trim
                        ldr.Item("AcStockID") = lReader.GetField(2).Trim
                        ldr.Item("AcStockUOMID") = lReader.GetField(3).Trim
                    End If

                    With ldr
                        .Item("Quantity") = Convert.ToDecimal(lReader.GetField(4))
                        .Item("DiscountType") = lReader.GetField(5)
                        ' DiscountValue must parse as a decimal in the current culture, or the
                        ' import stops at this record.
                        .Item("DiscountValue") = Convert.ToDecimal(lReader.GetField(6))
                        .Item("PrerequisiteType") = lReader.GetField(7)
                        .Item("AcStockGroupID") = lReader.GetField(8)
                        .Item("LinkCategory") = lReader.GetField(9)
                    End With

                    If lIsNew Then
                        FdtAcCARPromoGetItemsDelta.Rows.Add(ldr)
                    End If
                End While
            End Using
        End Using

        ' Returns the number of records read, whether they added or updated rows.
        Return Li_Result
    End Function
#End Region

End Class

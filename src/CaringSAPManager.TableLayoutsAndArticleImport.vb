' Builds empty in-memory DataTable schemas for promotion deltas, stock balances, moving average
' prices, sites, brands, categories and file lists, and loads article CSV files into DataTables
' held by the class. The shared factory functions only define columns, length limits, null rules,
' defaults and primary keys, and they keep no state. Each import method opens one CSV file through
' CsvHelper with the class's FCsvConfig and reads it record by record. For each record it looks up
' the record's key with Rows.Find, fills the non-key columns, and adds the row only when the key
' was not found. The target tables must therefore have primary keys that match, in order, the
' values each importer passes to Find. Every importer returns the number of records read, counting
' updates and inserts alike.
Imports System.IO
Imports CsvHelper
Imports CsvHelper.Configuration
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class CaringSAPManager

#Region "Member_Variable"
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Returns an empty table for promotion item deltas. No column accepts DBNull, so a caller must
    ''' set every column that has no default before Rows.Add, or NoNullAllowedException is thrown.
    ''' </summary>
    Public Shared Function Datatable_AcCARPromoGetItemsDelta() As DataTable
        Dim vNewDataTable As DataTable
        Dim vNewColumn As DataColumn

        vNewDataTable = New DataTable("AcCARPromoGetItemsDelta")

        vNewColumn = vNewDataTable.Columns.Add("BonusBuyNumber", GetType(System.String))
        ' Once MaxLength is set, assigning a longer string to the column raises ArgumentException.
        ' Here the bonus buy number is limited to 20 characters, and every later MaxLength works
        ' the same way.
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcLocationID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcStockID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcStockUOMID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("Quantity", GetType(System.Int32))
        vNewColumn.AllowDBNull = False
        ' The default of 0 lets a new row pass the non-null rule without Quantity being assigned.
        ' DiscountValue below follows the same rule.
        vNewColumn.DefaultValue = 0

        vNewColumn = vNewDataTable.Columns.Add("DiscountType", GetType(System.String))
        ' DiscountType takes one character, and PrerequisiteType below takes up to three, so
        ' longer codes fail on assignment.
        vNewColumn.MaxLength = 1
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("DiscountValue", GetType(System.Decimal))
        vNewColumn.AllowDBNull = False
        vNewColumn.DefaultValue = 0

        vNewColumn = vNewDataTable.Columns.Add("PrerequisiteType", GetType(System.String))
        vNewColumn.MaxLength = 3
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcStockGroupID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("LinkCategory", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        ' The composite key lets rows share a bonus buy number when their location, stock or unit
        ' differs. Adding a row whose four key values all match an existing row raises
        ' ConstraintException. Rows.Find on this table expects its key values in this column
        ' order.
        vNewDataTable.PrimaryKey = {vNewDataTable.Columns("BonusBuyNumber"),
                                     vNewDataTable.Columns("AcLocationID"),
                                     vNewDataTable.Columns("AcStockID"),
                                     vNewDataTable.Columns("AcStockUOMID")}

        ' The table comes back with no rows, and filling it is left to the caller.
        Return vNewDataTable
    End Function

    ''' <summary>
    ''' Returns an empty table of article quantities per stock, unit, location and company, with a
    ''' two-character status.
    ''' </summary>
    Public Shared Function Datatable_AcCARArticleLocationBalance() As DataTable
        Dim vNewDataTable As DataTable
        Dim vNewColumn As DataColumn
        ' VB declares an array by its upper bound, so vPrimaryKeys(3) has four slots, indices 0 to
        ' 3, one for each key column assigned below.
        Dim vPrimaryKeys(3) As DataColumn

        vNewDataTable = New DataTable("AcCARArticleLocationBalance")

        vNewColumn = vNewDataTable.Columns.Add("AcStockID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcStockUOMID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False
        ' New rows default to the unit "EA", so a row built from stock, location and company alone
        ' still has a complete key.
        vNewColumn.DefaultValue = "EA"

        vNewColumn = vNewDataTable.Columns.Add("AcLocationID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcCompanyID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        ' Quantity is Decimal here, unlike the Int32 Quantity in the promotion delta table, so
        ' fractional stock amounts are kept.
        vNewColumn = vNewDataTable.Columns.Add("Quantity", GetType(System.Decimal))
        vNewColumn.AllowDBNull = False
        vNewColumn.DefaultValue = 0

        vNewColumn = vNewDataTable.Columns.Add("Status", GetType(System.String))
        vNewColumn.MaxLength = 2
        vNewColumn.AllowDBNull = False

        ' The key order is stock, unit, location, company, and Rows.Find on this table must
        ' receive its values in that order, e.g. Find({stockID, "EA", locationID, companyID}).
        vPrimaryKeys(0) = vNewDataTable.Columns("AcStockID")
        vPrimaryKeys(1) = vNewDataTable.Columns("AcStockUOMID")
        vPrimaryKeys(2) = vNewDataTable.Columns("AcLocationID")
        vPrimaryKeys(3) = vNewDataTable.Columns("AcCompanyID")
        vNewDataTable.PrimaryKey = vPrimaryKeys

        Return vNewDataTable
    End Function

    'untuk delta
    Public Shared Function Datatable_AcCARArticleLocationBalanceDelta() As DataTable
        ' Builds a table identical, column for column, to Datatable_AcCARArticleLocationBalance,
        ' differing only in its table name. A schema change made to one must be repeated in the
        ' other to keep the two alike.
        Dim vNewDataTable As DataTable
        Dim vNewColumn As DataColumn
        Dim vPrimaryKeys(3) As DataColumn

        vNewDataTable = New DataTable("AcCARArticleLocationBalanceDelta")

        vNewColumn = vNewDataTable.Columns.Add("AcStockID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcStockUOMID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False
        vNewColumn.DefaultValue = "EA"

        vNewColumn = vNewDataTable.Columns.Add("AcLocationID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcCompanyID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("Quantity", GetType(System.Decimal))
        vNewColumn.AllowDBNull = False
        vNewColumn.DefaultValue = 0

        vNewColumn = vNewDataTable.Columns.Add("Status", GetType(System.String))
        vNewColumn.MaxLength = 2
        vNewColumn.AllowDBNull = False

        vPrimaryKeys(0) = vNewDataTable.Columns("AcStockID")
        vPrimaryKeys(1) = vNewDataTable.Columns("AcStockUOMID")
        vPrimaryKeys(2) = vNewDataTable.Columns("AcLocationID")
        vPrimaryKeys(3) = vNewDataTable.Columns("AcCompanyID")
        vNewDataTable.PrimaryKey = vPrimaryKeys

        Return vNewDataTable
    End Function

    ''' <summary>
    ''' Returns a table of moving average price per stock, unit, location and company. The key
    ''' matches the balance tables, and a single non-null decimal MAP column defaulting to 0 stands
    ''' in for quantity and status.
    ''' </summary>
    Public Shared Function Datatable_AcCARArticleMAP() As DataTable
        Dim vNewDataTable As DataTable
        Dim vNewColumn As DataColumn
        Dim vPrimaryKeys(3) As DataColumn

        vNewDataTable = New DataTable("AcCARArticleMAP")

        vNewColumn = vNewDataTable.Columns.Add("AcStockID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcStockUOMID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False
        vNewColumn.DefaultValue = "EA"

        vNewColumn = vNewDataTable.Columns.Add("AcLocationID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcCompanyID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        ' A new row gets a MAP of 0 unless one is assigned, so a row is never added with a missing
        ' price.
        vNewColumn = vNewDataTable.Columns.Add("MAP", GetType(System.Decimal))
        vNewColumn.AllowDBNull = False
        vNewColumn.DefaultValue = 0

        vPrimaryKeys(0) = vNewDataTable.Columns("AcStockID")
        vPrimaryKeys(1) = vNewDataTable.Columns("AcStockUOMID")
        vPrimaryKeys(2) = vNewDataTable.Columns("AcLocationID")
        vPrimaryKeys(3) = vNewDataTable.Columns("AcCompanyID")
        vNewDataTable.PrimaryKey = vPrimaryKeys

        Return vNewDataTable
    End Function

    ''' <summary>
    ''' Builds a table identical to Datatable_AcCARArticleMAP apart from the table name
    ''' "AcCARArticleMAPDelta".
    ''' </summary>
    Public Shared Function Datatable_AcCARArticleMAPDelta() As DataTable
        Dim vNewDataTable As DataTable
        Dim vNewColumn As DataColumn
        Dim vPrimaryKeys(3) As DataColumn

        vNewDataTable = New DataTable("AcCARArticleMAPDelta")

        vNewColumn = vNewDataTable.Columns.Add("AcStockID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcStockUOMID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False
        vNewColumn.DefaultValue = "EA"

        vNewColumn = vNewDataTable.Columns.Add("AcLocationID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcCompanyID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("MAP", GetType(System.Decimal))
        vNewColumn.AllowDBNull = False
        vNewColumn.DefaultValue = 0

        vPrimaryKeys(0) = vNewDataTable.Columns("AcStockID")
        vPrimaryKeys(1) = vNewDataTable.Columns("AcStockUOMID")
        vPrimaryKeys(2) = vNewDataTable.Columns("AcLocationID")
        vPrimaryKeys(3) = vNewDataTable.Columns("AcCompanyID")
        vNewDataTable.PrimaryKey = vPrimaryKeys

        Return vNewDataTable
    End Function

    ''' <summary>
    ''' Returns a site master table with one row per AcLocationID. Only AcLocationID, mDate and
    ''' mDateOnly are non-null. The date pair has no default, so both must be set before Rows.Add.
    ''' </summary>
    Public Shared Function Datatable_AcCARSiteMaster() As DataTable
        Dim vNewDataTable As DataTable
        Dim vNewColumn As DataColumn

        vNewDataTable = New DataTable("AcCARSiteMaster")

        vNewColumn = vNewDataTable.Columns.Add("AcLocationID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        ' Descriptive site columns are nullable and length-limited, so an absent value is stored
        ' as DBNull and an over-long one fails on assignment.
        vNewColumn = vNewDataTable.Columns.Add("storeName", GetType(System.String))
        vNewColumn.MaxLength = 35
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("compCodeName", GetType(System.String))
        vNewColumn.MaxLength = 25
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("streetName", GetType(System.String))
        vNewColumn.MaxLength = 60
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("posCode", GetType(System.String))
        vNewColumn.MaxLength = 10
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("city", GetType(System.String))
        vNewColumn.MaxLength = 35
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("region", GetType(System.String))
        vNewColumn.MaxLength = 3
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("country", GetType(System.String))
        vNewColumn.MaxLength = 3
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("telNo", GetType(System.String))
        vNewColumn.MaxLength = 16
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("faxNo", GetType(System.String))
        vNewColumn.MaxLength = 31
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("mobile", GetType(System.String))
        vNewColumn.MaxLength = 16
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("branchManager", GetType(System.String))
        vNewColumn.MaxLength = 30
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("areaManager", GetType(System.String))
        vNewColumn.MaxLength = 40
        vNewColumn.AllowDBNull = True

        ' The site, brand and category tables share the mDate/mDateOnly pair. The importers below
        ' always fill mDateOnly with the midnight of mDate.
        vNewColumn = vNewDataTable.Columns.Add("mDate", GetType(System.DateTime))
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("mDateOnly", GetType(System.DateTime))
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("fullCompCodeName", GetType(System.String))
        vNewColumn.MaxLength = 80
        vNewColumn.AllowDBNull = True

        ' Longitude and latitude are stored as text of up to 17 characters, not as numbers, so any
        ' numeric use must parse them first.
        vNewColumn = vNewDataTable.Columns.Add("longitude", GetType(System.String))
        vNewColumn.MaxLength = 17
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("latitude", GetType(System.String))
        vNewColumn.MaxLength = 17
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("registrationNo", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("priceZone", GetType(System.String))
        vNewColumn.MaxLength = 2
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("openingDate", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("closingDate", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("blockingReason", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("blockFromDate", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("blockToDate", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("regionDescription", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("searchTerm1", GetType(System.String))
        vNewColumn.MaxLength = 10
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("Street4", GetType(System.String))
        vNewColumn.MaxLength = 40
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("Street5", GetType(System.String))
        vNewColumn.MaxLength = 40
        vNewColumn.AllowDBNull = True

        ' Each weekday has a nullable From/To DateTime pair, so a day with no hours can stay
        ' DBNull.
        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourMonFrom", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourMonTo", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourTueFrom", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourTueTo", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourWedFrom", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourWedTo", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourThuFrom", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourThuTo", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourFriFrom", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourFriTo", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourSatFrom", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourSatTo", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourSunFrom", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARBusinessHourSunTo", GetType(System.DateTime))
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARAttribute2ID", GetType(System.String))
        vNewColumn.MaxLength = 2
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CARAttribute2Description", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = True


        ' With a single-column key, adding a second row for the same location raises
        ' ConstraintException.
        vNewDataTable.PrimaryKey = {vNewDataTable.Columns("AcLocationID")}

        Return vNewDataTable
    End Function

    ''' <summary>
    ''' Returns a brand master table keyed by AcStockBrandID. The brand description is required and
    ''' the brand type is optional.
    ''' </summary>
    Public Shared Function Datatable_AcCARBrandMaster() As DataTable
        Dim vNewDataTable As DataTable
        Dim vNewColumn As DataColumn

        vNewDataTable = New DataTable("AcCARBrandMaster")

        vNewColumn = vNewDataTable.Columns.Add("AcStockBrandID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcStockBrandDesc", GetType(System.String))
        vNewColumn.MaxLength = 100
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("BrandTypeID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("mDate", GetType(System.DateTime))
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("mDateOnly", GetType(System.DateTime))
        vNewColumn.AllowDBNull = False

        vNewDataTable.PrimaryKey = {vNewDataTable.Columns("AcStockBrandID")}

        Return vNewDataTable
    End Function

    ''' <summary>
    ''' Returns a category master table. Each stock category row carries required IDs and
    ''' descriptions for its category, division and business unit, with the upper-level IDs limited
    ''' to 18 characters. Only SubCategoryLongDesc may be null.
    ''' </summary>
    Public Shared Function Datatable_AcCARCategoryMaster() As DataTable
        Dim vNewDataTable As DataTable
        Dim vNewColumn As DataColumn

        vNewDataTable = New DataTable("AcCARCategoryMaster")

        vNewColumn = vNewDataTable.Columns.Add("AcStockCategoryID", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("AcStockCategoryDesc", GetType(System.String))
        vNewColumn.MaxLength = 100
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("SubCategoryLongDesc", GetType(System.String))
        vNewColumn.MaxLength = 60
        vNewColumn.AllowDBNull = True

        vNewColumn = vNewDataTable.Columns.Add("CategoryID", GetType(System.String))
        vNewColumn.MaxLength = 18
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("CategoryDesc", GetType(System.String))
        vNewColumn.MaxLength = 40
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("DivisionID", GetType(System.String))
        vNewColumn.MaxLength = 18
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("DivisionDesc", GetType(System.String))
        vNewColumn.MaxLength = 40
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("BusinessUnitID", GetType(System.String))
        vNewColumn.MaxLength = 18
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("BusinessUnitDesc", GetType(System.String))
        vNewColumn.MaxLength = 40
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("mDate", GetType(System.DateTime))
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("mDateOnly", GetType(System.DateTime))
        vNewColumn.AllowDBNull = False

        ' A stock category appears once, so its hierarchy columns are stored per category, not in
        ' separate tables.
        vNewDataTable.PrimaryKey = {vNewDataTable.Columns("AcStockCategoryID")}

        Return vNewDataTable
    End Function

    ''' <summary>
    ''' Returns a file list table under a caller-chosen name, so the same layout can serve several
    ''' lists.
    ''' </summary>
    Public Shared Function Datatable_File(paramDataTableName As String) As DataTable
        Dim vNewDataTable As DataTable
        Dim vNewColumn As DataColumn

        vNewDataTable = New DataTable(paramDataTableName)

        vNewColumn = vNewDataTable.Columns.Add("Code", GetType(System.String))
        vNewColumn.MaxLength = 20
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("Name", GetType(System.String))
        vNewColumn.MaxLength = 50
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("FileBatchNumber", GetType(System.String))
        vNewColumn.MaxLength = 30
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("FullFileName", GetType(System.String))
        vNewColumn.MaxLength = 512
        vNewColumn.AllowDBNull = False

        vNewColumn = vNewDataTable.Columns.Add("FileName", GetType(System.String))
        vNewColumn.MaxLength = 256
        vNewColumn.AllowDBNull = False

        ' The key is FileName, not FullFileName. Two paths ending in the same file name therefore
        ' count as duplicates, and the second Rows.Add raises ConstraintException.
        vNewDataTable.PrimaryKey = {vNewDataTable.Columns("FileName")}

        Return vNewDataTable
    End Function
#End Region

#Region "ArticleMaster"
    ''' <summary>
    ''' Upserts article master rows from a CSV file. Field 0 is the stock ID, and fields 1 to 3 are
    ''' description, department and payment type. The remaining fields follow one of two layouts,
    ''' chosen per record by its field count.
    ''' </summary>
    Public Function DoImportFile_AcCARArticleMaster(paramCSVFileName As String) As Integer
        Dim vCounter As Integer = 0

        ' The Using blocks close the file even when a conversion throws partway through. Rows
        ' added or changed before the failure stay in the table.
        Using vStreamReader As New System.IO.StreamReader(paramCSVFileName)
            Using vCsvReader As New CsvHelper.CsvReader(vStreamReader, FCsvConfig)
                'Read the rest of the Records
                While (vCsvReader.Read())
                    ' vCounter counts records read, not rows inserted. An update of an existing
                    ' stock ID counts the same as an insert, and a stock ID repeated in the file
                    ' counts twice.
                    vCounter += 1

                    Dim vDataRow As DataRow

                    ' Find with one value requires FdtAcCARArticleMaster to have a single-column
                    ' primary key on AcStockID. The ID is trimmed, so " 1001" and "1001" reach the
                    ' same row.
                    vDataRow = FdtAcCARArticleMaster.Rows.Find(vCsvReader.GetField(0).Trim())
                    Dim vIsNewRecord = False

                    If (vDataRow Is Nothing) Then
                        vIsNewRecord = True
                        ' NewRow returns a detached row holding the table defaults. Non-null rules
                        ' are checked only at Rows.Add, so the row is filled completely before
                        ' being added below.
                        vDataRow = FdtAcCARArticleMaster.NewRow()
                        vDataRow("AcStockID") = vCsvReader.GetField(0).Trim()
                    End If

                    ' Non-key text fields are stored exactly as read, without the trimming applied
                    ' to the key.
                    vDataRow("articleDescription") = vCsvReader.GetField(1)
                    vDataRow("deptID") = vCsvReader.GetField(2)
                    vDataRow("paymentType") = vCsvReader.GetField(3)

                    ' Parser.Count is the number of fields in the current record. With six or more
                    ' fields, the record is read as the longer layout: sub-category to tax
                    ' indicator in fields 4 to 11 and the change date in field 12.
                    If vCsvReader.Parser.Count >= 6 Then 'sudah versi baru, dimana ada subcategory
                        vDataRow("SubCategory") = vCsvReader.GetField(4)
                        vDataRow("BrandID") = vCsvReader.GetField(5)
                        vDataRow("BlueOceanItem") = vCsvReader.GetField(6)
                        vDataRow("OwnBrand") = vCsvReader.GetField(7)
                        vDataRow("BigCutItem") = vCsvReader.GetField(8)
                        vDataRow("ArticleType") = vCsvReader.GetField(9)
                        vDataRow("ArticleTypeDescription") = vCsvReader.GetField(10)
                        vDataRow("TaxIndicator") = vCsvReader.GetField(11)

                        ' Convert.ToDateTime parses with the current culture, so file dates must
                        ' match that culture's format. Unparseable text throws FormatException and
                        ' ends the import.
                        Dim vMDate As DateTime = Convert.ToDateTime(vCsvReader.GetField(12))

                        vDataRow("mDate") = vMDate
                        ' .Date keeps the day and drops the time, e.g. a stamp at 14:35 becomes
                        ' the same day at 00:00. All records of one day therefore share one
                        ' mDateOnly value.
                        vDataRow("mDateOnly") = vMDate.Date
                    Else
                        ' In the short layout, field 4 is the change date instead of the
                        ' sub-category.
                        Dim vMDate As DateTime = Convert.ToDateTime(vCsvReader.GetField(4))

                        vDataRow("mDate") = vMDate
                        vDataRow("mDateOnly") = vMDate.Date

                        ' The eight newer columns are set to empty strings, not DBNull. A row
                        ' first filled from a long-layout record loses those values when a
                        ' short-layout record for the same stock ID updates it.
                        vDataRow("SubCategory") = String.Empty
                        vDataRow("BrandID") = String.Empty
                        vDataRow("BlueOceanItem") = String.Empty
                        vDataRow("OwnBrand") = String.Empty
                        vDataRow("BigCutItem") = String.Empty
                        vDataRow("ArticleType") = String.Empty
                        vDataRow("ArticleTypeDescription") = String.Empty
                        vDataRow("TaxIndicator") = String.Empty
                    End If

                    ' Existing rows were changed in place, so only new rows are added. The new row
                    ' joins the table in this iteration, so a stock ID repeated later in the file
                    ' finds it and overwrites it, and the last occurrence wins.
                    If (vIsNewRecord) Then
                        FdtAcCARArticleMaster.Rows.Add(vDataRow)
                    End If
                End While
            End Using
        End Using

        Return vCounter
    End Function

    ''' <summary>
    ''' Upserts article descriptions keyed by stock and unit. Fields: 0 stock ID, 1 unit, 2 receipt
    ''' text, 3 POS text, 4 change date.
    ''' </summary>
    Public Function DoImportFile_AcCARArticleDescription(paramCSVFileName As String) As Integer
        Dim vCounter As Integer = 0

        Using vStreamReader As New System.IO.StreamReader(paramCSVFileName)
            Using vCsvReader As New CsvHelper.CsvReader(vStreamReader, FCsvConfig)

                'Read the rest of the Records
                While (vCsvReader.Read())
                    vCounter += 1

                    Dim vDataRow As DataRow

                    'StockID + StockUOMID
                    vDataRow = FdtAcCARArticleDescription.Rows.Find({vCsvReader.GetField(0).Trim(), vCsvReader.GetField(1).Trim()})

                    Dim vIsNewRecord = False

                    If (vDataRow Is Nothing) Then
                        vIsNewRecord = True
                        vDataRow = FdtAcCARArticleDescription.NewRow()
                        vDataRow("AcStockID") = vCsvReader.GetField(0).Trim()
                        vDataRow("AcStockUOMID") = vCsvReader.GetField(1).Trim()
                    End If

                    ' Receipt and POS text overwrite the stored values on every record, even for
                    ' an existing row.
                    vDataRow("receiptText") = vCsvReader.GetField(2)
                    vDataRow("posText") = vCsvReader.GetField(3)
                    Dim vMDate As DateTime = Convert.ToDateTime(vCsvReader.GetField(4))

                    vDataRow("mDate") = vMDate
                    ' mDateOnly is derived from the same parsed value as mDate, so the two always
                    ' agree on the day.
                    vDataRow("mDateOnly") = vMDate.Date

                    If (vIsNewRecord) Then
                        FdtAcCARArticleDescription.Rows.Add(vDataRow)
                    End If
                End While
            End Using
        End Using

        Return vCounter
    End Function

    ''' <summary>
    ''' Upserts unit conversions, weights, dimensions and volumes per stock and unit. Fields 2 and 3
    ''' are numerator and denominator, 4 is the base unit, 5 to 12 hold measurements with their
    ''' units, and 13 is the change date.
    ''' </summary>
    Public Function DoImportFile_AcCARArticleUOM(paramCSVFileName As String) As Integer
        Dim vCounter As Integer = 0

        Using vStreamReader As New System.IO.StreamReader(paramCSVFileName)
            Using vCsvReader As New CsvHelper.CsvReader(vStreamReader, FCsvConfig)

                'Read the rest of the Records
                While (vCsvReader.Read())
                    vCounter += 1

                    Dim vDataRow As DataRow

                    'StockID + StockUOMID
                    vDataRow = FdtAcCARArticleUOM.Rows.Find({vCsvReader.GetField(0).Trim(), vCsvReader.GetField(1).Trim()})

                    Dim vIsNewRecord = False

                    If (vDataRow Is Nothing) Then
                        vIsNewRecord = True
                        vDataRow = FdtAcCARArticleUOM.NewRow()
                        vDataRow("AcStockID") = vCsvReader.GetField(0).Trim()
                        vDataRow("AcStockUOMID") = vCsvReader.GetField(1).Trim()
                    End If

                    ' Convert.ToDecimal uses the current culture's decimal separator. An empty
                    ' numeric field throws FormatException, so every numeric field must be present
                    ' in each record.
                    vDataRow("Numerator") = Convert.ToDecimal(vCsvReader.GetField(2))
                    vDataRow("Denominator") = Convert.ToDecimal(vCsvReader.GetField(3))
                    vDataRow("AcStockUOMIDBaseID") = vCsvReader.GetField(4).Trim()

                    vDataRow("StockWeight") = Convert.ToDecimal(vCsvReader.GetField(5))

                    Dim vAcStockUOMIDWeight As String
                    vAcStockUOMIDWeight = vCsvReader.GetField(6).Trim()

                    ' A blank weight unit is stored as "NA", so this column never holds an empty
                    ' string. The dimension and volume units below get the same substitution.
                    If (vAcStockUOMIDWeight <> String.Empty) Then
                        vDataRow("AcStockUOMIDWeight") = vAcStockUOMIDWeight
                    Else
                        vDataRow("AcStockUOMIDWeight") = "NA"
                    End If

                    vDataRow("StockDimensionLength") = Convert.ToDecimal(vCsvReader.GetField(7))
                    vDataRow("StockDimensionWidth") = Convert.ToDecimal(vCsvReader.GetField(8))
                    vDataRow("StockDimensionHeight") = Convert.ToDecimal(vCsvReader.GetField(9))

                    Dim vAcStockUOMIDDimension As String
                    vAcStockUOMIDDimension = vCsvReader.GetField(10).Trim()

                    If (vAcStockUOMIDDimension <> String.Empty) Then
                        vDataRow("AcStockUOMIDDimension") = vAcStockUOMIDDimension
                    Else
                        vDataRow("AcStockUOMIDDimension") = "NA"
                    End If

                    vDataRow("StockVolume") = Convert.ToDecimal(vCsvReader.GetField(11))

                    Dim vAcStockUOMIDVolume As String
                    vAcStockUOMIDVolume = vCsvReader.GetField(12).Trim()

                    If (vAcStockUOMIDVolume <> String.Empty) Then
                        vDataRow("AcStockUOMIDVolume") = vAcStockUOMIDVolume
                    Else
                        vDataRow("AcStockUOMIDVolume") = "NA"
                    End If

                    Dim vMDate As DateTime = Convert.ToDateTime(vCsvReader.GetField(13))

                    vDataRow("mDate") = vMDate
                    vDataRow("mDateOnly") = vMDate.Date

                    ' The rate is read back from the two decimals just stored, e.g. Numerator 12
                    ' over Denominator 1 gives 12, and Numerator 1 over Denominator 4 gives 0.25.
                    ' A zero Denominator throws DivideByZeroException and ends the import, leaving
                    ' earlier rows in place.
                    vDataRow("StockUOMRate") = Convert.ToDecimal(vDataRow("Numerator")) / Convert.ToDecimal(vDataRow("Denominator"))


                    If (vIsNewRecord) Then
                        FdtAcCARArticleUOM.Rows.Add(vDataRow)
                    End If
                End While
            End Using
        End Using

        Return vCounter
    End Function

    ''' <summary>
    ''' Upserts deleted-barcode entries keyed by stock ID. Only field 0 is read, and the row is
    ''' stamped with the local time of import rather than a date from the file.
    ''' </summary>
    Public Function DoImportFile_AcCARArticleDeletedBarcode(paramCSVFileName As String) As Integer
        Dim vCounter As Integer = 0

        Using vStreamReader As New System.IO.StreamReader(paramCSVFileName)
            Using vCsvReader As New CsvHelper.CsvReader(vStreamReader, FCsvConfig)

                'Read the rest of the Records
                While (vCsvReader.Read())
                    vCounter += 1

                    Dim vDataRow As DataRow
                    Dim vNow As DateTime

                    'StockID
                    vDataRow = FdtAcCARArticleDeletedBarcode.Rows.Find({vCsvReader.GetField(0).Trim()})

                    Dim vIsNewRecord = False

                    If (vDataRow Is Nothing) Then
                        vIsNewRecord = True
                        vDataRow = FdtAcCARArticleDeletedBarcode.NewRow()
                        vDataRow("AcStockID") = vCsvReader.GetField(0).Trim()
                    End If

                    ' Now is read once per record, so mDate and mDateOnly on one row agree even if
                    ' the import runs across midnight.
                    vNow = Now

                    vDataRow("mDate") = vNow
                    vDataRow("mDateOnly") = vNow.Date

                    If (vIsNewRecord) Then
                        FdtAcCARArticleDeletedBarcode.Rows.Add(vDataRow)
                    End If
                End While
            End Using
        End Using

        Return vCounter
    End Function

    ''' <summary>
    ''' Upserts barcodes. Fields: 0 stock ID, 1 unit, 2 mainGtin, 3 barcode, 4 change date.
    ''' </summary>
    Public Function DoImportFile_AcCARArticleBarcode(paramCSVFileName As String) As Integer
        Dim vCounter As Integer = 0

        Using vStreamReader As New System.IO.StreamReader(paramCSVFileName)
            Using vCsvReader As New CsvHelper.CsvReader(vStreamReader, FCsvConfig)

                'Read the rest of the Records
                While (vCsvReader.Read())
                    vCounter += 1

                    Dim vDataRow As DataRow
                    Dim vNow As DateTime

                    'StockID + StockUOMID + Code
                    vDataRow = FdtAcCARArticleBarcode.Rows.Find({vCsvReader.GetField(0).Trim(), vCsvReader.GetField(1).Trim(), vCsvReader.GetField(3).Trim()})

                    Dim vIsNewRecord = False

                    If (vDataRow Is Nothing) Then
                        vIsNewRecord = True
                        vDataRow = FdtAcCARArticleBarcode.NewRow()
                        vDataRow("AcStockID") = vCsvReader.GetField(0).Trim()
                        vDataRow("AcStockUOMID") = vCsvReader.GetField(1).Trim()
                        vDataRow("StockBarcode") = vCsvReader.GetField(3).Trim()
                    End If

                    vDataRow("mainGtin") = vCsvReader.GetField(2)
                    ' Despite its name, vNow holds the file's change date from field 4 here, not
                    ' the current time.
                    vNow = Convert.ToDateTime(vCsvReader.GetField(4))
                    vDataRow("mDate") = vNow
                    vDataRow("mDateOnly") = vNow.Date

                    If (vIsNewRecord) Then
                        FdtAcCARArticleBarcode.Rows.Add(vDataRow)
                    End If
                End While
            End Using
        End Using

        Return vCounter
    End Function

    ''' <summary>
    ''' Upserts article status per stock and location. Fields: 0 stock ID, 1 location, 2 status, 3
    ''' change date. The result is one row per stock/location pair.
    ''' </summary>
    Public Function DoImportFile_AcCARArticleSite(paramCSVFileName As String) As Integer
        Dim vCounter As Integer = 0

        Using vStreamReader As New System.IO.StreamReader(paramCSVFileName)
            Using vCsvReader As New CsvHelper.CsvReader(vStreamReader, FCsvConfig)

                'Read the rest of the Records
                While (vCsvReader.Read())
                    vCounter += 1

                    Dim vDataRow As DataRow


                    'StockID + LocationID
                    vDataRow = FdtAcCARArticleSite.Rows.Find({vCsvReader.GetField(0).Trim(), vCsvReader.GetField(1).Trim()})

                    Dim vIsNewRecord = False

                    If (vDataRow Is Nothing) Then
                        vIsNewRecord = True
                        vDataRow = FdtAcCARArticleSite.NewRow()
                        vDataRow("AcStockID") = vCsvReader.GetField(0).Trim()
                        vDataRow("AcLocationID") = vCsvReader.GetField(1).Trim()
                    End If

                    ' The status text is stored untrimmed, while the two key fields are trimmed.
                    vDataRow("articleStatus") = vCsvReader.GetField(2)
                    Dim vMDate As DateTime = Convert.ToDateTime(vCsvReader.GetField(3))
                    vDataRow("mDate") = vMDate
                    vDataRow("mDateOnly") = vMDate.Date

                    If (vIsNewRecord) Then
                        FdtAcCARArticleSite.Rows.Add(vDataRow)
                    End If
                End While
            End Using
        End Using

        Return vCounter
    End Function

    ''' <summary>
    ''' Upserts price conditions under a six-part key of stock, location, unit, condition type,
    ''' validity start and validity end. The same stock, location, unit and type with a different
    ''' validity period becomes a separate row.
    ''' </summary>
    Public Function DoImportFile_AcCARArticlePriceCondition(paramCSVFileName As String) As Integer
        Dim vCounter As Integer = 0

        Using vStreamReader As New System.IO.StreamReader(paramCSVFileName)
            Using vCsvReader As New CsvHelper.CsvReader(vStreamReader, FCsvConfig)

                'Read the rest of the Records
                While (vCsvReader.Read())
                    vCounter += 1

                    Dim vDataRow As DataRow
                    Dim vNow As DateTime

                    'StockID + LocationID + UOM + TypeCondition + StartDate + EndDate
                    vDataRow = FdtAcCARArticlePriceCondtion.Rows.Find(New String() {vCsvReader.GetField(0).Trim(),
                                                                       vCsvReader.GetField(1).Trim(),
                                                                       vCsvReader.GetField(2).Trim(),
                                                                       vCsvReader.GetField(3).Trim(),
                                                                       CStr(Convert.ToDateTime(vCsvReader.GetField(4).Trim())),
                                                                       CStr(Convert.ToDateTime(vCsvReader.GetField(5).Trim()))})


                    Dim vIsNewRecord = False

                    If (vDataRow Is Nothing) Then
                        vIsNewRecord = True
                        vDataRow = FdtAcCARArticlePriceCondtion.NewRow()
                        vDataRow("AcStockID") = vCsvReader.GetField(0).Trim()
                        vDataRow("AcLocationID") = vCsvReader.GetField(1).Trim()
                        vDataRow("AcStockUOMID") = vCsvReader.GetField(2).Trim()
                        vDataRow("typeCondition") = vCsvReader.GetField(3).Trim()
                        ' The validity dates are stored as DateTime values parsed from the same
                        ' trimmed fields used in the lookup.
                        vDataRow("validityStartDate") = Convert.ToDateTime(vCsvReader.GetField(4).Trim())
                        vDataRow("validityEndDate") = Convert.ToDateTime(vCsvReader.GetField(5).Trim())
                    End If

                    vDataRow("signCondition") = vCsvReader.GetField(6).Trim()
                    ' conditionRate is kept as trimmed text, whereas Amount and Quantity are
                    ' converted to Decimal and fail on non-numeric input.
                    vDataRow("conditionRate") = vCsvReader.GetField(7).Trim()
                    vDataRow("Amount") = Convert.ToDecimal(vCsvReader.GetField(8).Trim())
                    vDataRow("Quantity") = Convert.ToDecimal(vCsvReader.GetField(9).Trim())
                    vDataRow("AcCurrencyID") = vCsvReader.GetField(10).Trim()
                    ' vNow holds the change date from field 11, not the current time.
                    vNow = Convert.ToDateTime(vCsvReader.GetField(11))

                    vDataRow("mDate") = vNow
                    vDataRow("mDateOnly") = vNow.Date

                    ' New rows are added only after all key and value columns are set, so the
                    ' table's non-null and key checks see the complete row.
                    If (vIsNewRecord) Then
                        FdtAcCARArticlePriceCondtion.Rows.Add(vDataRow)
                    End If
                End While
            End Using
        End Using

        Return vCounter
    End Function

#End Region

End Class

' Holds twenty in-memory DataTables, a database connection string and a CsvHelper configuration
' for reading pipe-delimited text. The constructor keeps the connection string, sets up the CSV
' options and then fills every table field by calling a Shared Datatable_ function. Each instance
' therefore starts with empty tables whose column types, length caps, null rules, defaults and
' primary keys are already fixed. The properties hand out and replace those same table objects, so
' rows are filled in place. DataTable enforces those constraints as rows are added, so any loader
' must supply every required column that has no default and keep key combinations unique.
Imports System.Globalization
Imports CsvHelper
Imports CsvHelper.Configuration
Imports Newtonsoft.Json

Partial Public Class CaringSAPManager

 ''' <summary>
 ''' Stored exactly as passed to the constructor; nothing in this class part opens a connection or
 ''' checks the string's format.
 ''' </summary>
 Private FDBConnectionString As String
 ''' <summary>
 ''' Built once in the constructor and reused, so every reader given this object shares the same
 ''' delimiter, header and bad-data settings.
 ''' </summary>
 Private FCsvConfig As CsvConfiguration

 ''' <summary>
 ''' Backing fields for the table properties. They are first set in the constructor and can be
 ''' replaced later through the matching property setter.
 ''' </summary>
 Private FdtAcCARArticleMaster As DataTable
 Private FdtAcCARArticleDescription As DataTable
 Private FdtAcCARArticleUOM As DataTable
 Private FdtAcCARArticleDeletedBarcode As DataTable
 Private FdtAcCARArticleBarcode As DataTable
 Private FdtAcCARArticleSite As DataTable
 Private FdtAcCARArticlePriceCondtion As DataTable
 Private FdtAcCARPromoHeaderBulk As DataTable
 Private FdtAcCARPromoBuyItemsBulk As DataTable
 Private FdtAcCARPromoGetItemsBulk As DataTable
 Private FdtAcCARPromoHeaderDelta As DataTable
 Private FdtAcCARPromoBuyItemsDelta As DataTable
 Private FdtAcCARPromoGetItemsDelta As DataTable
 Private FdtAcCARArticleLocationBalance As DataTable
 Private FdtAcCARArticleLocationBalanceDelta As DataTable
 Private FdtAcCARArticleMAP As DataTable
 Private FdtAcCARArticleMAPDelta As DataTable
 Private FdtAcCARSiteMaster As DataTable
 Private FdtAcCARBrandMaster As DataTable
 Private FdtAcCARCategoryMaster As DataTable

 Private Const BATCH_COMMIT_COUNT As Integer = 5000
 Private Const COMMAND_TIME_OUT As Integer = 3600


 ''' <summary>
 ''' Like every table property here, the getter returns the live table and not a copy, so rows a
 ''' caller adds are seen by everyone holding it. The setter swaps the reference and does not check
 ''' that the new table has the expected columns or key.
 ''' </summary>
 Public Property dtAcCARArticleMaster As DataTable
  Get
   Return FdtAcCARArticleMaster
  End Get
  Set(value As DataTable)
   FdtAcCARArticleMaster = value
  End Set
 End Property

 Public Property dtAcCARArticleDescription As DataTable
  Get
   Return FdtAcCARArticleDescription
  End Get
  Set(value As DataTable)
   FdtAcCARArticleDescription = value
  End Set
 End Property

 Public Property dtAcCARArticleUOM As DataTable
  Get
   Return FdtAcCARArticleUOM
  End Get
  Set(value As DataTable)
   FdtAcCARArticleUOM = value
  End Set
 End Property

 Public Property dtAcCARArticleDeletedBarcode As DataTable
  Get
   Return FdtAcCARArticleDeletedBarcode
  End Get
  Set(value As DataTable)
   FdtAcCARArticleDeletedBarcode = value
  End Set
 End Property

 Public Property dtAcCARArticleBarcode As DataTable
  Get
   Return FdtAcCARArticleBarcode
  End Get
  Set(value As DataTable)
   FdtAcCARArticleBarcode = value
  End Set
 End Property

 Public Property dtAcCARArticleSite As DataTable
  Get
   Return FdtAcCARArticleSite
  End Get
  Set(value As DataTable)
   FdtAcCARArticleSite = value
  End Set
 End Property

 Public Property dtAcCARBrandMaster As DataTable
  Get
   Return FdtAcCARBrandMaster
  End Get
  Set(value As DataTable)
   FdtAcCARBrandMaster = value
  End Set
 End Property

 Public Property dtAcCARCategoryMaster As DataTable
  Get
   Return FdtAcCARCategoryMaster
  End Get
  Set(value As DataTable)
   FdtAcCARCategoryMaster = value
  End Set
 End Property


 Public Property dtAcCARArticlePriceCondtion As DataTable
  Get
   Return FdtAcCARArticlePriceCondtion
  End Get
  Set(value As DataTable)
   FdtAcCARArticlePriceCondtion = value
  End Set
 End Property


 Public Property dtAcCARPromoHeaderBulk As DataTable
  Get
   Return FdtAcCARPromoHeaderBulk
  End Get
  Set(value As DataTable)
   FdtAcCARPromoHeaderBulk = value
  End Set
 End Property

 Public Property dtAcCARPromoBuyItemsBulk As DataTable
  Get
   Return FdtAcCARPromoBuyItemsBulk
  End Get
  Set(value As DataTable)
   FdtAcCARPromoBuyItemsBulk = value
  End Set
 End Property

 Public Property dtAcCARPromoGetItemsBulk As DataTable
  Get
   Return FdtAcCARPromoGetItemsBulk
  End Get
  Set(value As DataTable)
   FdtAcCARPromoGetItemsBulk = value
  End Set
 End Property

 Public Property dtAcCARPromoHeaderDelta As DataTable
  Get
   Return FdtAcCARPromoHeaderDelta
  End Get
  Set(value As DataTable)
   FdtAcCARPromoHeaderDelta = value
  End Set
 End Property

 Public Property dtAcCARPromoBuyItemsDelta As DataTable
  Get
   Return FdtAcCARPromoBuyItemsDelta
  End Get
  Set(value As DataTable)
   FdtAcCARPromoBuyItemsDelta = value
  End Set
 End Property

 Public Property dtAcCARPromoGetItemsDelta As DataTable
  Get
   Return FdtAcCARPromoGetItemsDelta
  End Get
  Set(value As DataTable)
   FdtAcCARPromoGetItemsDelta = value
  End Set
 End Property


 Public Property dtAcCARArticleLocationBalance As DataTable
  Get
   Return FdtAcCARArticleLocationBalance
  End Get
  Set(value As DataTable)
   FdtAcCARArticleLocationBalance = value
  End Set
 End Property

 Public Property dtAcCARArticleLocationBalanceDelta As DataTable
  Get
   Return FdtAcCARArticleLocationBalanceDelta
  End Get
  Set(value As DataTable)
   FdtAcCARArticleLocationBalanceDelta = value
  End Set
 End Property

 Public Property dtAcCARArticleMAP As DataTable
  Get
   Return FdtAcCARArticleMAP
  End Get
  Set(value As DataTable)
   FdtAcCARArticleMAP = value
  End Set
 End Property

 Public Property dtAcCARArticleMAPDelta As DataTable
  Get
   Return FdtAcCARArticleMAPDelta
  End Get
  Set(value As DataTable)
   FdtAcCARArticleMAPDelta = value
  End Set
 End Property

 Public Property dtAcCARSiteMaster As DataTable
  Get
   Return FdtAcCARSiteMaster
  End Get
  Set(value As DataTable)
   FdtAcCARSiteMaster = value
  End Set
 End Property


 ''' <summary>
 ''' Only the connection string comes from the caller. Everything else is fixed, so two managers
 ''' differ only in connection string and in whatever rows are later loaded into their tables.
 ''' </summary>
 Public Sub New(paramDBConnectionString As String)
  FDBConnectionString = paramDBConnectionString
  ' InvariantCulture makes number and date parsing independent of the machine's regional settings,
  ' so a decimal point or date order in the feed is read the same way on every host.
  FCsvConfig = New CsvConfiguration(CultureInfo.InvariantCulture)

  With FCsvConfig
   ' Fields are split at every pipe, so a line such as A1|Soap|D01 yields three fields.
   .Delimiter = "|"
   ' With no header record, the first line of a file is read as data and not as column names.
   .HasHeaderRecord = False
   ' Empty lines in a file are skipped and produce no record, so trailing blank lines do not
   ' create empty rows.
   .IgnoreBlankLines = True
   .Quote = String.Empty
   ' A null BadDataFound callback tells CsvHelper to raise nothing when it meets a malformed
   ' field, so such lines are read as they are.
   .BadDataFound = Nothing
  End With

  ' Each Datatable_ function defined below builds a new DataTable on every call, so the tables of
  ' one manager are separate objects from those of another.
  FdtAcCARArticleMaster = Datatable_AcCARArticleMaster()
  FdtAcCARArticleDescription = Datatable_AcCARArticleDescription()
  FdtAcCARArticleUOM = Datatable_AcCARArticleUOM()
  FdtAcCARArticleDeletedBarcode = Datatable_AcCARArticleDeletedBarcode()
  FdtAcCARArticleBarcode = Datatable_AcCARArticleBarcode()
  FdtAcCARArticleSite = Datatable_AcCARArticleSite()
  FdtAcCARArticlePriceCondtion = Datatable_AcCARArticlePriceCondition()
  FdtAcCARPromoHeaderBulk = Datatable_AcCARPromoHeaderBulk()
  FdtAcCARPromoBuyItemsBulk = Datatable_AcCARPromoBuyItemsBulk()
  FdtAcCARPromoGetItemsBulk = Datatable_AcCARPromoGetItemsBulk()

  FdtAcCARPromoHeaderDelta = Datatable_AcCARPromoHeaderDelta()
  FdtAcCARPromoBuyItemsDelta = Datatable_AcCARPromoBuyItemsDelta()
  FdtAcCARPromoGetItemsDelta = Datatable_AcCARPromoGetItemsDelta()
  FdtAcCARArticleLocationBalance = Datatable_AcCARArticleLocationBalance()
  FdtAcCARArticleLocationBalanceDelta = Datatable_AcCARArticleLocationBalanceDelta()
  FdtAcCARArticleMAP = Datatable_AcCARArticleMAP()
  FdtAcCARArticleMAPDelta = Datatable_AcCARArticleMAPDelta()
  FdtAcCARSiteMaster = Datatable_AcCARSiteMaster()
  FdtAcCARBrandMaster = Datatable_AcCARBrandMaster()
  FdtAcCARCategoryMaster = Datatable_AcCARCategoryMaster()
 End Sub

 ''' <summary>
 ''' Defines one row per AcStockID. The ID, the description and both mDate columns are required,
 ''' while the classification, brand and flag columns accept DBNull. Because the function is Shared,
 ''' callers can get an empty table of the same shape without creating a manager.
 ''' </summary>
 Public Shared Function Datatable_AcCARArticleMaster() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARArticleMaster")

  With ldt
   ' Setting MaxLength on a string column makes DataTable reject a longer value with an
   ' ArgumentException instead of cutting it short. For example, a 21-character stock ID cannot be
   ' stored here.
   With .Columns.Add("AcStockID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("articleDescription", GetType(String))
    .MaxLength = 100
    .AllowDBNull = False
   End With

   With .Columns.Add("deptID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With

   With .Columns.Add("paymentType", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With

   ' Neither date column has a default, so a row added without both mDate and mDateOnly raises
   ' NoNullAllowedException. The column type keeps the time part, and nothing in the table strips
   ' it from mDateOnly.
   .Columns.Add("mDate", GetType(DateTime)).AllowDBNull = False
   .Columns.Add("mDateOnly", GetType(DateTime)).AllowDBNull = False

   With .Columns.Add("SubCategory", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With

   With .Columns.Add("BrandID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With

   With .Columns.Add("BlueOceanItem", GetType(String))
    ' Flag columns capped at one character accept DBNull, but a two-character value is rejected.
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("OwnBrand", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("BigCutItem", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("ArticleType", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With

   With .Columns.Add("ArticleTypeDescription", GetType(String))
    .MaxLength = 100
    .AllowDBNull = True
   End With

   With .Columns.Add("TaxIndicator", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   ' Making AcStockID the primary key also marks it unique, so adding a second row with the same
   ' ID raises ConstraintException. It also lets Rows.Find look up a row by the ID alone.
   .PrimaryKey = {.Columns("AcStockID")}
  End With

  Return ldt
 End Function

 ''' <summary>
 ''' Holds the text for one article in one unit of measure, keyed by the pair of IDs. The receipt
 ''' and POS texts are optional, and the two mDate columns are required.
 ''' </summary>
 Public Shared Function Datatable_AcCARArticleDescription() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARArticleDescription")

  With ldt
   With .Columns.Add("AcStockID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("AcStockUOMID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("receiptText", GetType(String))
    .MaxLength = 100
    .AllowDBNull = True
   End With

   With .Columns.Add("posText", GetType(String))
    .MaxLength = 100
    .AllowDBNull = True
   End With

   .Columns.Add("mDate", GetType(DateTime)).AllowDBNull = False
   .Columns.Add("mDateOnly", GetType(DateTime)).AllowDBNull = False

   ' With a composite key, stock A1 can have one row for unit EA and another for unit BOX. A
   ' second A1/EA row is rejected with ConstraintException.
   .PrimaryKey = {.Columns("AcStockID"), .Columns("AcStockUOMID")}
  End With

  Return ldt
 End Function

 ''' <summary>
 ''' Has one row per article and unit pair, carrying conversion factors, weight, dimensions and
 ''' volume, each paired with its own unit column.
 ''' </summary>
 Public Shared Function Datatable_AcCARArticleUOM() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARArticleUOM")

  With ldt
   With .Columns.Add("AcStockID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("AcStockUOMID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   ' Numerator and Denominator start at 1 in every new row. A loader that leaves them unset still
   ' passes the non-null rule and stores 1, not DBNull.
   With .Columns.Add("Denominator", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 1
   End With

   With .Columns.Add("Numerator", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 1
   End With

   ' This base unit column is required and has no default, so every row must name it explicitly.
   With .Columns.Add("AcStockUOMIDBaseID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   .Columns.Add("mDate", GetType(DateTime)).AllowDBNull = False
   .Columns.Add("mDateOnly", GetType(DateTime)).AllowDBNull = False

   ' StockUOMRate defaults to 1 while the weight, dimension and volume figures default to 0. A row
   ' built only from its keys therefore reads as rate 1 and weight 0.
   With .Columns.Add("StockUOMRate", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 1
   End With

   With .Columns.Add("StockWeight", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With

   ' Each measurement unit column here and below is required with no default. A row must set
   ' AcStockUOMIDWeight, AcStockUOMIDDimension and AcStockUOMIDVolume even when the matching
   ' figure stays at 0, or Rows.Add raises NoNullAllowedException.
   With .Columns.Add("AcStockUOMIDWeight", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("StockDimensionLength", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With

   With .Columns.Add("StockDimensionWidth", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With

   With .Columns.Add("StockDimensionHeight", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With

   With .Columns.Add("AcStockUOMIDDimension", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("StockVolume", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With

   With .Columns.Add("AcStockUOMIDVolume", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   ' The key matches the description table's key, so a description row and a unit row for the same
   ' article and unit share the same key values.
   .PrimaryKey = {.Columns("AcStockID"), .Columns("AcStockUOMID")}
  End With

  Return ldt
 End Function

 ''' <summary>
 ''' Holds only the stock ID and the two dates. Because AcStockID alone is the key, the table holds
 ''' at most one row per article no matter how many barcodes that article had.
 ''' </summary>
 Public Shared Function Datatable_AcCARArticleDeletedBarcode() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARArticleDeletedBarcode")

  With ldt
   With .Columns.Add("AcStockID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   .Columns.Add("mDate", GetType(DateTime)).AllowDBNull = False
   .Columns.Add("mDateOnly", GetType(DateTime)).AllowDBNull = False

   .PrimaryKey = {.Columns("AcStockID")}
  End With

  Return ldt
 End Function


 ''' <summary>
 ''' Lists barcodes per article and unit. The barcode value itself is part of the key, so one unit
 ''' can carry several barcodes.
 ''' </summary>
 Public Shared Function Datatable_AcCARArticleBarcode() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARArticleBarcode")

  With ldt
   With .Columns.Add("AcStockID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("AcStockUOMID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With


   ' mainGtin is optional and capped at two characters, so it holds a short marker and not a
   ' barcode.
   With .Columns.Add("mainGtin", GetType(String))
    .MaxLength = 2
    .AllowDBNull = True
   End With

   With .Columns.Add("StockBarcode", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With



   .Columns.Add("mDate", GetType(DateTime)).AllowDBNull = False
   .Columns.Add("mDateOnly", GetType(DateTime)).AllowDBNull = False

   ' For example, A1/EA/111 and A1/EA/222 can coexist, but a repeated A1/EA/111 raises
   ' ConstraintException. The same barcode under a different unit is a different key.
   .PrimaryKey = {.Columns("AcStockID"), .Columns("AcStockUOMID"), .Columns("StockBarcode")}
  End With

  Return ldt
 End Function


 ''' <summary>
 ''' Holds a per-location status for each article. The status is optional and capped at two
 ''' characters.
 ''' </summary>
 Public Shared Function Datatable_AcCARArticleSite() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARArticleSite")

  With ldt
   With .Columns.Add("AcStockID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("AcLocationID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("articleStatus", GetType(String))
    .MaxLength = 2
    .AllowDBNull = True
   End With

   .Columns.Add("mDate", GetType(DateTime)).AllowDBNull = False
   .Columns.Add("mDateOnly", GetType(DateTime)).AllowDBNull = False

   ' Stock A1 may have one row per location, such as A1/S01 and A1/S02. A repeat of either pair is
   ' rejected.
   .PrimaryKey = {.Columns("AcStockID"), .Columns("AcLocationID")}
  End With

  Return ldt
 End Function

 ''' <summary>
 ''' Holds one price condition per article, location, unit, condition type and validity window, with
 ''' optional sign, rate and currency and required Amount and Quantity.
 ''' </summary>
 Public Shared Function Datatable_AcCARArticlePriceCondition() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARArticlePriceCondition")

  With ldt
   With .Columns.Add("AcStockID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("AcLocationID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("AcStockUOMID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   ' typeCondition is part of the key and limited to four characters, so it must always be set.
   With .Columns.Add("typeCondition", GetType(String))
    .MaxLength = 4
    .AllowDBNull = False
   End With


   ' Both validity dates are required and form part of the key. Their full DateTime values are
   ' compared, so two windows that differ only in time of day count as different keys.
   With .Columns.Add("validityStartDate", GetType(Date))
    .AllowDBNull = False
   End With

   With .Columns.Add("validityEndDate", GetType(Date))
    .AllowDBNull = False
   End With

   With .Columns.Add("signCondition", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With


   ' conditionRate is held as text and is not parsed, unlike Amount and Quantity, which are
   ' numeric.
   With .Columns.Add("conditionRate", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With


   ' Amount and Quantity default to 0, so a condition row loaded without them stores zero, not
   ' DBNull.
   With .Columns.Add("Amount", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With

   With .Columns.Add("Quantity", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With

   With .Columns.Add("AcCurrencyID", GetType(String))
    .MaxLength = 10
    .AllowDBNull = True
   End With

   .Columns.Add("mDate", GetType(DateTime)).AllowDBNull = False
   .Columns.Add("mDateOnly", GetType(DateTime)).AllowDBNull = False

   ' The six-column key lets the same article, location, unit and condition type appear once per
   ' validity window. For example, windows starting on two different dates make two rows, but
   ' loading the same window twice raises ConstraintException.
   .PrimaryKey = {.Columns("AcStockID"), .Columns("AcLocationID"), .Columns("AcStockUOMID"), .Columns("typeCondition"), .Columns("validityStartDate"), .Columns("validityEndDate")}
  End With

  Return ldt
 End Function

 ''' <summary>
 ''' Describes a promotion header per BonusBuyNumber and location. Its required text, profile and
 ''' date columns sit alongside optional flags, currency and grouping IDs.
 ''' </summary>
 Public Shared Function Datatable_AcCARPromoHeaderBulk() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARPromoHeaderBulk")

  With ldt
   With .Columns.Add("BonusBuyNumber", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("AcLocationID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("BonusBuyDescription", GetType(String))
    .MaxLength = 100
    .AllowDBNull = False
   End With
   With .Columns.Add("BonusBuyProfile", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   ' StartDate and EndDate have no default and cannot be null. The table does not check that
   ' EndDate falls on or after StartDate.
   .Columns.Add("StartDate", GetType(Date)).AllowDBNull = False
   .Columns.Add("EndDate", GetType(Date)).AllowDBNull = False

   With .Columns.Add("ActiveStatus", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("AcCurrencyID", GetType(String))
    .MaxLength = 10
    .AllowDBNull = True
   End With

   ' MinValue and MaxLimit default to 0 when a loader does not set them.
   With .Columns.Add("MinValue", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With

   With .Columns.Add("MaxLimit", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With

   With .Columns.Add("StoreWide_indic", GetType(String))
    .MaxLength = 2
    .AllowDBNull = True
   End With
   With .Columns.Add("PromoHeaderID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With

   With .Columns.Add("PromoHeaderDesc", GetType(String))
    .MaxLength = 100
    .AllowDBNull = True
   End With

   With .Columns.Add("PromoMasterID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With


   With .Columns.Add("PromoMasterDesc", GetType(String))
    .MaxLength = 100
    .AllowDBNull = True
   End With

   ' Creation and change moments are stored both as a Date plus a TimeSpan and as a combined
   ' DateTime in the columns below. All six are required, and the table does not check that each
   ' pair agrees with its combined value.
   .Columns.Add("CreationDate", GetType(Date)).AllowDBNull = False
   .Columns.Add("CreationTime", GetType(TimeSpan)).AllowDBNull = False
   .Columns.Add("ChangeDate", GetType(Date)).AllowDBNull = False
   .Columns.Add("ChangeTime", GetType(TimeSpan)).AllowDBNull = False

   ' Because the combined values carry no default, a loader must fill them itself, for instance by
   ' adding the time column to its date column.
   .Columns.Add("CreationDateTime", GetType(Date)).AllowDBNull = False
   .Columns.Add("ChangeDateTime", GetType(Date)).AllowDBNull = False

   With .Columns.Add("AutoApply", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("NonCoExist", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("Member", GetType(String))
    .MaxLength = 2
    .AllowDBNull = True
   End With

   With .Columns.Add("TierPricing", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("StampPromotion", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("StampPromoCampaignID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With

   ' The same BonusBuyNumber may appear once per location, such as B1/S01 and B1/S02, so a
   ' promotion valid at many sites takes many header rows.
   .PrimaryKey = {.Columns("BonusBuyNumber"), .Columns("AcLocationID")}

  End With

  Return ldt
 End Function

 ''' <summary>
 ''' Lists the items a promotion requires a customer to buy, per promotion, location, article and
 ''' unit.
 ''' </summary>
 Public Shared Function Datatable_AcCARPromoBuyItemsBulk() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARPromoBuyItemsBulk")

  With ldt
   With .Columns.Add("BonusBuyNumber", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("AcLocationID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("AcStockID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("AcStockUOMID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   ' Quantity is an Integer here, unlike the Decimal quantities in the price condition table, and
   ' it defaults to 0.
   With .Columns.Add("Quantity", GetType(Integer))
    .AllowDBNull = False
    .DefaultValue = 0
   End With
   ' PrerequisiteType, AcStockGroupID and LinkCategory are required strings with no default, so
   ' every item row must set all three, even when one does not apply.
   With .Columns.Add("PrerequisiteType", GetType(String))
    .MaxLength = 3
    .AllowDBNull = False
   End With

   With .Columns.Add("AcStockGroupID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("LinkCategory", GetType(String)) 'BrandID, Category
    .MaxLength = 20
    .AllowDBNull = False
   End With

   ' The key leaves out the prerequisite and group columns. Two rows for the same promotion,
   ' location, article and unit that differ only in AcStockGroupID collide and raise
   ' ConstraintException.
   .PrimaryKey = {.Columns("BonusBuyNumber"), .Columns("AcLocationID"), .Columns("AcStockID"), .Columns("AcStockUOMID")}
  End With

  Return ldt
 End Function

 ''' <summary>
 ''' Has the same keys as the buy-items table, but lists the items a promotion gives and how each
 ''' one is discounted.
 ''' </summary>
 Public Shared Function Datatable_AcCARPromoGetItemsBulk() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARPromoGetItemsBulk")

  With ldt
   With .Columns.Add("BonusBuyNumber", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("AcLocationID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("AcStockID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("AcStockUOMID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("Quantity", GetType(Integer))
    .AllowDBNull = False
    .DefaultValue = 0
   End With
   ' DiscountType is a required single character with no default, while DiscountValue below falls
   ' back to 0.
   With .Columns.Add("DiscountType", GetType(String))
    .MaxLength = 1
    .AllowDBNull = False
   End With
   With .Columns.Add("DiscountValue", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With
   With .Columns.Add("PrerequisiteType", GetType(String))
    .MaxLength = 3
    .AllowDBNull = False
   End With

   With .Columns.Add("AcStockGroupID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("LinkCategory", GetType(String)) 'BrandID, Category
    .MaxLength = 20
    .AllowDBNull = False
   End With

   ' The key matches the buy-items key, so a single article and unit can appear once on the buy
   ' side and once on the get side of the same promotion at one location.
   .PrimaryKey = {.Columns("BonusBuyNumber"), .Columns("AcLocationID"), .Columns("AcStockID"), .Columns("AcStockUOMID")}
  End With

  Return ldt
 End Function

#Region "Delta"
 ''' <summary>
 ''' Has the same columns, lengths, null rules, defaults and key as the bulk header table, and only
 ''' the table name differs. A column change made to one should be made to the other, or code moving
 ''' rows between them will meet a mismatched schema.
 ''' </summary>
 Public Shared Function Datatable_AcCARPromoHeaderDelta() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARPromoHeaderDelta")

  With ldt
   With .Columns.Add("BonusBuyNumber", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("AcLocationID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("BonusBuyDescription", GetType(String))
    .MaxLength = 100
    .AllowDBNull = False
   End With
   With .Columns.Add("BonusBuyProfile", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   .Columns.Add("StartDate", GetType(Date)).AllowDBNull = False
   .Columns.Add("EndDate", GetType(Date)).AllowDBNull = False

   With .Columns.Add("ActiveStatus", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("AcCurrencyID", GetType(String))
    .MaxLength = 10
    .AllowDBNull = True
   End With

   With .Columns.Add("MinValue", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With

   With .Columns.Add("MaxLimit", GetType(Decimal))
    .AllowDBNull = False
    .DefaultValue = 0
   End With

   With .Columns.Add("StoreWide_indic", GetType(String))
    .MaxLength = 2
    .AllowDBNull = True
   End With
   With .Columns.Add("PromoHeaderID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With

   With .Columns.Add("PromoHeaderDesc", GetType(String))
    .MaxLength = 100
    .AllowDBNull = True
   End With

   With .Columns.Add("PromoMasterID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With


   With .Columns.Add("PromoMasterDesc", GetType(String))
    .MaxLength = 100
    .AllowDBNull = True
   End With

   .Columns.Add("CreationDate", GetType(Date)).AllowDBNull = False
   .Columns.Add("CreationTime", GetType(TimeSpan)).AllowDBNull = False
   .Columns.Add("ChangeDate", GetType(Date)).AllowDBNull = False
   .Columns.Add("ChangeTime", GetType(TimeSpan)).AllowDBNull = False

   .Columns.Add("CreationDateTime", GetType(Date)).AllowDBNull = False
   .Columns.Add("ChangeDateTime", GetType(Date)).AllowDBNull = False

   With .Columns.Add("AutoApply", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("NonCoExist", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("Member", GetType(String))
    .MaxLength = 2
    .AllowDBNull = True
   End With

   With .Columns.Add("TierPricing", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("StampPromotion", GetType(String))
    .MaxLength = 1
    .AllowDBNull = True
   End With

   With .Columns.Add("StampPromoCampaignID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = True
   End With

   ' As in the bulk header, the key is BonusBuyNumber plus AcLocationID, so a delta load can hold
   ' one row per promotion and site.
   .PrimaryKey = {.Columns("BonusBuyNumber"), .Columns("AcLocationID")}

  End With

  Return ldt
 End Function

 ''' <summary>
 ''' Mirrors the bulk buy-items schema column for column, under its own table name.
 ''' </summary>
 Public Shared Function Datatable_AcCARPromoBuyItemsDelta() As DataTable
  Dim ldt As DataTable

  ldt = New DataTable("AcCARPromoBuyItemsDelta")

  With ldt
   With .Columns.Add("BonusBuyNumber", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("AcLocationID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("AcStockID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("AcStockUOMID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With
   With .Columns.Add("Quantity", GetType(Integer))
    .AllowDBNull = False
    .DefaultValue = 0
   End With
   With .Columns.Add("PrerequisiteType", GetType(String))
    .MaxLength = 3
    .AllowDBNull = False
   End With

   With .Columns.Add("AcStockGroupID", GetType(String))
    .MaxLength = 20
    .AllowDBNull = False
   End With

   With .Columns.Add("LinkCategory", GetType(String)) 'BrandID, Category
    .MaxLength = 20
    .AllowDBNull = False
   End With

   ' The four-part key matches the bulk buy-items key, so a row taken from one table fits the
   ' other's key without change.
   .PrimaryKey = {.Columns("BonusBuyNumber"), .Columns("AcLocationID"), .Columns("AcStockID"), .Columns("AcStockUOMID")}
  End With

  Return ldt
 End Function


#End Region


End Class

' Holds four in-memory tables that mirror database staging tables for stock, barcode, image and
' stock balance rows, and moves them into SQL Server. A caller fills the tables through the
' properties and then calls the matching DoSaveToDatabase_ method, which clears the staging table
' and bulk-copies every row into it. The two ApplyNewOrChanges methods then run stored procedures
' for a location and company. These procedures act only on data already in the database. The last
' two methods write POS cash sale sync results through stored procedures. Every database method
' opens and closes its own connection and reports success as a Boolean.
Imports System.Globalization
Imports System.Text
Imports CsvHelper
Imports CsvHelper.Configuration

''' <summary>
''' One instance keeps one connection string and one set of tables. The property setters can swap a
''' table out, and each save method writes whichever table object the field holds at the moment of
''' the call. A replacement table should come from the matching Datatable_ factory so that its
''' column order stays the same.
''' </summary>
Public Class SmartIntegrationManager

    ''' <summary>
    ''' No connection is held between calls; each database method builds a new SqlConnection from
    ''' this string.
    ''' </summary>
    Dim FDBConnectionString As String

    ''' <summary>
    ''' Builds the CSV settings and the four empty tables, so the table properties return a usable
    ''' table until a caller assigns something else.
    ''' </summary>
    Public Sub New(ByVal paramDBConnectionString As String)
        Me.FDBConnectionString = paramDBConnectionString

        ' With the invariant culture, numbers and dates are read the same way on any machine
        ' culture. The settings describe pipe-delimited records with no header row, so fields are
        ' taken by position, and blank lines are skipped. Setting BadDataFound to Nothing removes
        ' the handler, so a malformed field is not reported.
        FCsvConfig = New CsvHelper.Configuration.CsvConfiguration(CultureInfo.InvariantCulture)
        With FCsvConfig
            .Delimiter = "|"
            .HasHeaderRecord = False
            .IgnoreBlankLines = True
            .Quote = String.Empty
            .BadDataFound = Nothing
        End With

        FdtAcLANRONEXStock = Datatable_AcLANRONEXStock()
        FdtAcLANRONEXStockBarcode = Datatable_AcLANRONEXStockBarcode()
        FdtAcLANRONEXStockImage = Datatable_AcLANRONEXStockImage()
        FdtAcLANRONEXStockBalance = Datatable_AcLANRONEXStockBalance()
    End Sub

#Region "UPLOAD STOCKS"

    ''' <summary>
    ''' Backing fields for the four tables that the constructor creates and that the save methods
    ''' bulk-copy.
    ''' </summary>
    Private FdtAcLANRONEXStock As DataTable
    Private FdtAcLANRONEXStockBarcode As DataTable
    Private FdtAcLANRONEXStockImage As DataTable
    Private FdtAcLANRONEXStockBalance As DataTable

    Private FCsvConfig As CsvConfiguration
    ''' <summary>
    ''' Timeout in seconds, used only by the two sync-status methods. The staging saves use 600
    ''' seconds and the apply procedures use 1800 seconds instead.
    ''' </summary>
    Const COMMAND_TIME_OUT As Integer = 3600
    ''' <summary>
    ''' Used only as the bulk-copy batch size when a table has no rows.
    ''' </summary>
    Const BATCH_COMMIT_COUNT As Integer = 5000

    ''' <summary>
    ''' Exposes the stock table for filling. The getter returns the live table, not a copy, so rows
    ''' the caller adds are the rows the save method writes.
    ''' </summary>
    Public Property dtAcLANRONEXStock As DataTable
        Get
            Return FdtAcLANRONEXStock
        End Get
        Set(value As DataTable)
            FdtAcLANRONEXStock = value
        End Set
    End Property

    Public Property dtAcLANRONEXStockBarcode As DataTable
        Get
            Return FdtAcLANRONEXStockBarcode
        End Get
        Set(value As DataTable)
            FdtAcLANRONEXStockBarcode = value
        End Set
    End Property

    Public Property dtAcLANRONEXStockImage As DataTable
        Get
            Return FdtAcLANRONEXStockImage
        End Get
        Set(value As DataTable)
            FdtAcLANRONEXStockImage = value
        End Set
    End Property

    Public Property dtAcLANRONEXStockBalance As DataTable
        Get
            Return FdtAcLANRONEXStockBalance
        End Get
        Set(value As DataTable)
            FdtAcLANRONEXStockBalance = value
        End Set
    End Property

    ''' <summary>
    ''' Builds the stock staging schema. It is Shared, so a caller can make a fresh empty table
    ''' without an instance. MaxLength is enforced when a string is set, so a 41-character AcStockID
    ''' raises an exception as the row is filled rather than at the server. Columns with AllowDBNull
    ''' False must be set before the row is added. The Decimal quantity and price columns default to
    ''' 0, and the one-character flags NonActive, WgtItm and Consignment default to "0".
    ''' </summary>
    Public Shared Function Datatable_AcLANRONEXStock() As DataTable
        Dim vTEMPdtAcLANRONEXStock As DataTable = New DataTable("AcLANRONEXStock")
        Dim dcTEMPAcStockID = vTEMPdtAcLANRONEXStock.Columns.Add("AcStockID", GetType(String)) : dcTEMPAcStockID.MaxLength = 40 : dcTEMPAcStockID.AllowDBNull = False
        Dim dcTEMPStockDescription1 = vTEMPdtAcLANRONEXStock.Columns.Add("StockDescription1", GetType(String)) : dcTEMPStockDescription1.MaxLength = 100 : dcTEMPStockDescription1.AllowDBNull = False
        Dim dcTEMPStockDescription2 = vTEMPdtAcLANRONEXStock.Columns.Add("StockDescription2", GetType(String)) : dcTEMPStockDescription2.MaxLength = 100 : dcTEMPStockDescription2.AllowDBNull = True
        Dim dcTEMPOnHandQty = vTEMPdtAcLANRONEXStock.Columns.Add("OnHandQty", GetType(Decimal)) : dcTEMPOnHandQty.DefaultValue = 0 : dcTEMPOnHandQty.AllowDBNull = False
        Dim dcTEMPAcStockUOMID = vTEMPdtAcLANRONEXStock.Columns.Add("AcStockUOMID", GetType(String)) : dcTEMPAcStockUOMID.MaxLength = 20 : dcTEMPAcStockUOMID.AllowDBNull = False
        Dim dcTEMPAcStockUOMDesc = vTEMPdtAcLANRONEXStock.Columns.Add("AcStockUOMDesc", GetType(String)) : dcTEMPAcStockUOMDesc.MaxLength = 100 : dcTEMPAcStockUOMDesc.AllowDBNull = False
        Dim dcTEMPPackQty = vTEMPdtAcLANRONEXStock.Columns.Add("PackQty", GetType(Decimal)) : dcTEMPPackQty.DefaultValue = 0 : dcTEMPPackQty.AllowDBNull = False
        Dim dcTEMPAcSupplierID = vTEMPdtAcLANRONEXStock.Columns.Add("AcSupplierID", GetType(String)) : dcTEMPAcSupplierID.MaxLength = 20 : dcTEMPAcSupplierID.AllowDBNull = True
        Dim dcTEMPAcSupplierName = vTEMPdtAcLANRONEXStock.Columns.Add("AcSupplierName", GetType(String)) : dcTEMPAcSupplierName.MaxLength = 100 : dcTEMPAcSupplierName.AllowDBNull = True
        Dim dcTEMPDptNo = vTEMPdtAcLANRONEXStock.Columns.Add("DptNo", GetType(String)) : dcTEMPDptNo.MaxLength = 20 : dcTEMPDptNo.AllowDBNull = True
        Dim dcTEMPDpt_Name = vTEMPdtAcLANRONEXStock.Columns.Add("Dpt_Name", GetType(String)) : dcTEMPDpt_Name.MaxLength = 100 : dcTEMPDpt_Name.AllowDBNull = True
        Dim dcTEMPClssNo = vTEMPdtAcLANRONEXStock.Columns.Add("ClssNo", GetType(String)) : dcTEMPClssNo.MaxLength = 20 : dcTEMPClssNo.AllowDBNull = True
        Dim dcTEMPClss_Name = vTEMPdtAcLANRONEXStock.Columns.Add("Clss_Name", GetType(String)) : dcTEMPClss_Name.MaxLength = 100 : dcTEMPClss_Name.AllowDBNull = True
        Dim dcTEMPAcStockBrandID = vTEMPdtAcLANRONEXStock.Columns.Add("AcStockBrandID", GetType(String)) : dcTEMPAcStockBrandID.MaxLength = 20 : dcTEMPAcStockBrandID.AllowDBNull = True
        Dim dcTEMPAcStockBrandDesc = vTEMPdtAcLANRONEXStock.Columns.Add("AcStockBrandDesc", GetType(String)) : dcTEMPAcStockBrandDesc.MaxLength = 100 : dcTEMPAcStockBrandDesc.AllowDBNull = True
        Dim dcTEMPNonActive = vTEMPdtAcLANRONEXStock.Columns.Add("NonActive", GetType(String)) : dcTEMPNonActive.MaxLength = 1 : dcTEMPNonActive.DefaultValue = "0" : dcTEMPNonActive.AllowDBNull = True
        Dim dcTEMPWgtItm = vTEMPdtAcLANRONEXStock.Columns.Add("WgtItm", GetType(String)) : dcTEMPWgtItm.MaxLength = 1 : dcTEMPWgtItm.DefaultValue = "0" : dcTEMPWgtItm.AllowDBNull = True
        Dim dcTEMPWgtType = vTEMPdtAcLANRONEXStock.Columns.Add("WgtType", GetType(String)) : dcTEMPWgtType.MaxLength = 20 : dcTEMPWgtType.AllowDBNull = True
        Dim dcTEMPConsignment = vTEMPdtAcLANRONEXStock.Columns.Add("Consignment", GetType(String)) : dcTEMPConsignment.MaxLength = 1 : dcTEMPConsignment.DefaultValue = "0" : dcTEMPConsignment.AllowDBNull = True
        Dim dcTEMPTaxCode = vTEMPdtAcLANRONEXStock.Columns.Add("TaxCode", GetType(String)) : dcTEMPTaxCode.MaxLength = 20 : dcTEMPTaxCode.AllowDBNull = True
        Dim dcTEMPTaxRate = vTEMPdtAcLANRONEXStock.Columns.Add("TaxRate", GetType(Decimal)) : dcTEMPTaxRate.DefaultValue = 0 : dcTEMPTaxRate.AllowDBNull = True
        Dim dcTEMPRetail_Price = vTEMPdtAcLANRONEXStock.Columns.Add("Retail_Price", GetType(Decimal)) : dcTEMPRetail_Price.DefaultValue = 0 : dcTEMPRetail_Price.AllowDBNull = True
        Dim dcTEMPOffer_Price = vTEMPdtAcLANRONEXStock.Columns.Add("Offer_Price", GetType(Decimal)) : dcTEMPOffer_Price.DefaultValue = 0 : dcTEMPOffer_Price.AllowDBNull = True
        ' The offer date columns are named StartDate and EndDate, not Offer_StartDate. Because the
        ' bulk copy matches by position, only their place between Offer_Price and Mbr_Price
        ' matters to the server.
        Dim dcTEMPOffer_StartDate = vTEMPdtAcLANRONEXStock.Columns.Add("StartDate", GetType(Date)) : dcTEMPOffer_StartDate.AllowDBNull = True
        Dim dcTEMPOffer_EndDate = vTEMPdtAcLANRONEXStock.Columns.Add("EndDate", GetType(Date)) : dcTEMPOffer_EndDate.AllowDBNull = True
        Dim dcTEMPMbr_Price = vTEMPdtAcLANRONEXStock.Columns.Add("Mbr_Price", GetType(Decimal)) : dcTEMPMbr_Price.DefaultValue = 0 : dcTEMPMbr_Price.AllowDBNull = True
        Dim dcTEMPMbr_StartDate = vTEMPdtAcLANRONEXStock.Columns.Add("Mbr_StartDate", GetType(Date)) : dcTEMPMbr_StartDate.AllowDBNull = True
        Dim dcTEMPMbr_EndDate = vTEMPdtAcLANRONEXStock.Columns.Add("Mbr_EndDate", GetType(Date)) : dcTEMPMbr_EndDate.AllowDBNull = True
        Dim dcTEMPAcCompanyID = vTEMPdtAcLANRONEXStock.Columns.Add("AcCompanyID", GetType(String)) : dcTEMPAcCompanyID.MaxLength = 20 : dcTEMPAcCompanyID.AllowDBNull = False
        Dim dcTEMPAcLocationID = vTEMPdtAcLANRONEXStock.Columns.Add("AcLocationID", GetType(String)) : dcTEMPAcLocationID.MaxLength = 20 : dcTEMPAcLocationID.AllowDBNull = False
        ' Each stock can appear once per unit of measure. Adding a second row with the same
        ' AcStockID and AcStockUOMID throws a ConstraintException. Company and location are not
        ' part of the key, so one load cannot hold the same stock and unit for two locations.
        vTEMPdtAcLANRONEXStock.PrimaryKey = New DataColumn() {dcTEMPAcStockID, dcTEMPAcStockUOMID}

        Return vTEMPdtAcLANRONEXStock
    End Function

    ''' <summary>
    ''' Builds the barcode staging schema. The three-column key lets one stock and unit carry
    ''' several barcodes but rejects the same barcode twice for that pair. The same barcode under a
    ''' different stock is not blocked by this key.
    ''' </summary>
    Public Shared Function Datatable_AcLANRONEXStockBarcode() As DataTable
        Dim vTEMPdtAcLANRONEXStockBarcode As DataTable = New DataTable("AcLANRONEXStockBarcode")
        Dim dcTEMPAcStockID = vTEMPdtAcLANRONEXStockBarcode.Columns.Add("AcStockID", GetType(String)) : dcTEMPAcStockID.MaxLength = 40 : dcTEMPAcStockID.AllowDBNull = False
        Dim dcTEMPStockUOMID = vTEMPdtAcLANRONEXStockBarcode.Columns.Add("AcStockUOMID", GetType(String)) : dcTEMPStockUOMID.MaxLength = 20 : dcTEMPStockUOMID.AllowDBNull = False
        Dim dcTEMPStockBarcode = vTEMPdtAcLANRONEXStockBarcode.Columns.Add("StockBarcode", GetType(String)) : dcTEMPStockBarcode.MaxLength = 40 : dcTEMPStockBarcode.AllowDBNull = False
        Dim dcTEMPAcCompanyID = vTEMPdtAcLANRONEXStockBarcode.Columns.Add("AcCompanyID", GetType(String)) : dcTEMPAcCompanyID.MaxLength = 20 : dcTEMPAcCompanyID.AllowDBNull = False
        Dim dcTEMPAcLocationID = vTEMPdtAcLANRONEXStockBarcode.Columns.Add("AcLocationID", GetType(String)) : dcTEMPAcLocationID.MaxLength = 20 : dcTEMPAcLocationID.AllowDBNull = False
        vTEMPdtAcLANRONEXStockBarcode.PrimaryKey = New DataColumn() {dcTEMPAcStockID, dcTEMPStockUOMID, dcTEMPStockBarcode}

        Return vTEMPdtAcLANRONEXStockBarcode
    End Function

    ''' <summary>
    ''' Builds the image staging schema. A row may carry a URL, the image bytes, both or neither,
    ''' since both columns allow nulls.
    ''' </summary>
    Public Shared Function Datatable_AcLANRONEXStockImage() As DataTable
        Dim vTEMPdtAcLANRONEXStockImage As DataTable = New DataTable("AcLANRONEXStockImage")
        Dim dcTEMPAcStockID = vTEMPdtAcLANRONEXStockImage.Columns.Add("AcStockID", GetType(String)) : dcTEMPAcStockID.MaxLength = 40 : dcTEMPAcStockID.AllowDBNull = False
        Dim dcTEMPStockUOMID = vTEMPdtAcLANRONEXStockImage.Columns.Add("AcStockUOMID", GetType(String)) : dcTEMPStockUOMID.MaxLength = 20 : dcTEMPStockUOMID.AllowDBNull = False
        ' ItemNo defaults to 1 and is part of the key. A second image for the same stock and unit,
        ' added without its own ItemNo, collides with the first and throws, so extra images need
        ' 2, 3 and so on.
        Dim dcTEMPItemNo = vTEMPdtAcLANRONEXStockImage.Columns.Add("ItemNo", GetType(Integer)) : dcTEMPItemNo.DefaultValue = 1 : dcTEMPItemNo.AllowDBNull = False
        Dim dcTEMPImageUrl = vTEMPdtAcLANRONEXStockImage.Columns.Add("ImageUrl", GetType(String)) : dcTEMPImageUrl.MaxLength = 1024 : dcTEMPImageUrl.AllowDBNull = True

        Dim dcTEMPStockImage = vTEMPdtAcLANRONEXStockImage.Columns.Add("StockImage", GetType(Byte())) : dcTEMPStockImage.AllowDBNull = True
        Dim dcTEMPAcCompanyID = vTEMPdtAcLANRONEXStockImage.Columns.Add("AcCompanyID", GetType(String)) : dcTEMPAcCompanyID.MaxLength = 20 : dcTEMPAcCompanyID.AllowDBNull = False
        Dim dcTEMPAcLocationID = vTEMPdtAcLANRONEXStockImage.Columns.Add("AcLocationID", GetType(String)) : dcTEMPAcLocationID.MaxLength = 20 : dcTEMPAcLocationID.AllowDBNull = False
        vTEMPdtAcLANRONEXStockImage.PrimaryKey = New DataColumn() {dcTEMPAcStockID, dcTEMPStockUOMID, dcTEMPItemNo}

        Return vTEMPdtAcLANRONEXStockImage
    End Function

    ''' <summary>
    ''' Replaces the whole stock staging table with the in-memory rows.
    ''' </summary>
    Public Function DoSaveToDatabase_AcLANRONEXStock(ByVal paramAcLocationID As String, ByRef paramErrorLog As String) As Boolean
        Dim vReturn As Boolean = False
        Using SqlCon As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                SqlCon.Open()
                Dim MySb As New StringBuilder()
                Dim MyRow As Integer = 0

                ' AcceptChanges removes rows marked Deleted from the table, so rows the caller
                ' deleted are gone before the copy. All remaining rows are sent whatever their
                ' earlier state.
                FdtAcLANRONEXStock.AcceptChanges()

                ' Batch size equals the row count, so the whole table goes in one batch; 12,000
                ' rows gives one batch of 12,000. An empty table gets 5,000 only to avoid a zero
                ' size, and WriteToServer then sends nothing. The staging table is left empty
                ' after the truncate.
                MyRow = FdtAcLANRONEXStock.Rows.Count
                If MyRow = 0 Then MyRow = BATCH_COMMIT_COUNT
                ' TRUNCATE empties the table for every location and company. It runs as its own
                ' statement before the copy, with no enclosing transaction in this method, so if
                ' the copy then fails the staging table has already been cleared.
                Dim SqlComm As New SqlClient.SqlCommand("TRUNCATE TABLE AcLANRONEXStock", SqlCon)
                SqlComm.CommandType = CommandType.Text
                SqlComm.CommandTimeout = 600
                SqlComm.ExecuteNonQuery()

                ' No column mappings are set, so SqlBulkCopy matches columns by position. The
                ' column order built in Datatable_AcLANRONEXStock must match the AcLANRONEXStock table
                ' column for column, and a column added or moved in one place must be added or
                ' moved in the other.
                Dim SqlBC As New SqlClient.SqlBulkCopy(SqlCon)
                SqlBC.DestinationTableName = "AcLANRONEXStock"
                SqlBC.BulkCopyTimeout = 600
                SqlBC.BatchSize = MyRow
                SqlBC.WriteToServer(FdtAcLANRONEXStock)
                SqlBC.Close()

                vReturn = True
            Catch ex As Exception
                ' Only the exception message is passed back. paramErrorLog is left as the caller
                ' passed it on success, so the Boolean result, not the string, tells whether the
                ' save worked.
                paramErrorLog = ex.Message
                vReturn = False
            Finally
                ' Closing here and then disposing at End Using is harmless, because closing an
                ' already closed connection does nothing.
                SqlCon.Close()
            End Try
        End Using
        Return vReturn
    End Function

    ''' <summary>
    ''' Replaces the whole barcode staging table with the in-memory rows. It follows the same order
    ''' as the stock save: remove deleted rows, truncate the table, then copy all rows in one batch.
    ''' </summary>
    Public Function DoSaveToDatabase_AcLANRONEXStockBarcode(ByVal paramAcLocationID As String, ByRef paramErrorLog As String) As Boolean
        Dim vReturn As Boolean = False
        Using SqlCon As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                SqlCon.Open()
                Dim MySb As New StringBuilder()
                Dim MyRow As Integer = 0

                FdtAcLANRONEXStockBarcode.AcceptChanges()

                MyRow = FdtAcLANRONEXStockBarcode.Rows.Count
                If MyRow = 0 Then MyRow = BATCH_COMMIT_COUNT
                Dim SqlComm As New SqlClient.SqlCommand("TRUNCATE TABLE AcLANRONEXStockBarcode", SqlCon)
                SqlComm.CommandType = CommandType.Text
                SqlComm.CommandTimeout = 600
                SqlComm.ExecuteNonQuery()

                ' Columns are matched by position, as for the stock table, so
                ' Datatable_AcLANRONEXStockBarcode must keep the column order of AcLANRONEXStockBarcode.
                Dim SqlBC As New SqlClient.SqlBulkCopy(SqlCon)
                SqlBC.DestinationTableName = "AcLANRONEXStockBarcode"
                SqlBC.BulkCopyTimeout = 600
                SqlBC.BatchSize = MyRow
                SqlBC.WriteToServer(FdtAcLANRONEXStockBarcode)
                SqlBC.Close()

                vReturn = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                vReturn = False
            Finally
                SqlCon.Close()
            End Try
        End Using
        Return vReturn
    End Function

    ''' <summary>
    ''' Replaces the whole image staging table with the in-memory rows. StockImage bytes are sent
    ''' with each row, so a large image set makes one large batch, since the batch size equals the
    ''' row count.
    ''' </summary>
    Public Function DoSaveToDatabase_AcLANRONEXStockImage(ByVal paramAcLocationID As String, ByRef paramErrorLog As String) As Boolean
        Dim vReturn As Boolean = False
        Using SqlCon As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                SqlCon.Open()
                Dim MySb As New StringBuilder()
                Dim MyRow As Integer = 0

                FdtAcLANRONEXStockImage.AcceptChanges()

                MyRow = FdtAcLANRONEXStockImage.Rows.Count
                If MyRow = 0 Then MyRow = BATCH_COMMIT_COUNT
                Dim SqlComm As New SqlClient.SqlCommand("TRUNCATE TABLE AcLANRONEXStockImage", SqlCon)
                SqlComm.CommandType = CommandType.Text
                SqlComm.CommandTimeout = 600
                SqlComm.ExecuteNonQuery()

                ' Columns are matched by position, so Datatable_AcLANRONEXStockImage must keep the
                ' column order of AcLANRONEXStockImage.
                Dim SqlBC As New SqlClient.SqlBulkCopy(SqlCon)
                SqlBC.DestinationTableName = "AcLANRONEXStockImage"
                SqlBC.BulkCopyTimeout = 600
                SqlBC.BatchSize = MyRow
                SqlBC.WriteToServer(FdtAcLANRONEXStockImage)
                SqlBC.Close()

                vReturn = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                vReturn = False
            Finally
                SqlCon.Close()
            End Try
        End Using
        Return vReturn
    End Function

    ''' <summary>
    ''' Unlike the other three saves, this one clears only the given location's balance rows, so
    ''' other locations' balances stay in the staging table between runs.
    ''' </summary>
    Public Function DoSaveToDatabase_AcLANRONEXStockBalance(ByVal paramAcLocationID As String, ByRef paramErrorLog As String) As Boolean
        Dim vReturn As Boolean = False
        Using SqlCon As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                SqlCon.Open()
                Dim MySb As New StringBuilder()
                Dim MyRow As Integer = 0

                FdtAcLANRONEXStockBalance.AcceptChanges()

                MyRow = FdtAcLANRONEXStockBalance.Rows.Count
                If MyRow = 0 Then MyRow = BATCH_COMMIT_COUNT

                ' The delete filters only on AcLocationID, while the bulk copy inserts every
                ' in-memory row whatever its own AcLocationID. Rows for another location in the
                ' table are added next to that location's existing rows, and a key clash there
                ' makes the copy fail.
                Dim SqlComm As New SqlClient.SqlCommand("DELETE AcLANRONEXStockBalance WHERE AcLocationID = @AcLocationID", SqlCon)
                SqlComm.CommandType = CommandType.Text
                SqlComm.Parameters.AddWithValue("AcLocationID", paramAcLocationID)
                SqlComm.CommandTimeout = 600
                SqlComm.ExecuteNonQuery()

                ' Columns are matched by position, so Datatable_AcLANRONEXStockBalance must keep the
                ' column order of AcLANRONEXStockBalance.
                Dim SqlBC As New SqlClient.SqlBulkCopy(SqlCon)
                SqlBC.DestinationTableName = "AcLANRONEXStockBalance"
                SqlBC.BulkCopyTimeout = 600
                SqlBC.BatchSize = MyRow
                SqlBC.WriteToServer(FdtAcLANRONEXStockBalance)
                SqlBC.Close()

                vReturn = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                vReturn = False
            Finally
                SqlCon.Close()
            End Try
        End Using
        Return vReturn
    End Function

    ''' <summary>
    ''' Builds the balance staging schema. Its column order differs from the stock table, with
    ''' OnHandQty second, which matters because the copy is positional. The four-column key allows
    ''' the same stock and unit once per location and company.
    ''' </summary>
    Public Shared Function Datatable_AcLANRONEXStockBalance() As DataTable
        Dim vTEMPdtAcLANRONEXStockBalance As DataTable = New DataTable("AcLANRONEXStockBalance")
        Dim dcTEMPAcStockID = vTEMPdtAcLANRONEXStockBalance.Columns.Add("AcStockID", GetType(String)) : dcTEMPAcStockID.MaxLength = 40 : dcTEMPAcStockID.AllowDBNull = False
        Dim dcTEMPOnHandQty = vTEMPdtAcLANRONEXStockBalance.Columns.Add("OnHandQty", GetType(Decimal)) : dcTEMPOnHandQty.DefaultValue = 0 : dcTEMPOnHandQty.AllowDBNull = False
        Dim dcTEMPAcStockUOMID = vTEMPdtAcLANRONEXStockBalance.Columns.Add("AcStockUOMID", GetType(String)) : dcTEMPAcStockUOMID.MaxLength = 20 : dcTEMPAcStockUOMID.AllowDBNull = False
        Dim dcTEMPAcStockUOMDesc = vTEMPdtAcLANRONEXStockBalance.Columns.Add("AcStockUOMDesc", GetType(String)) : dcTEMPAcStockUOMDesc.MaxLength = 100 : dcTEMPAcStockUOMDesc.AllowDBNull = False
        Dim dcTEMPPackQty = vTEMPdtAcLANRONEXStockBalance.Columns.Add("PackQty", GetType(Decimal)) : dcTEMPPackQty.DefaultValue = 0 : dcTEMPPackQty.AllowDBNull = False

        Dim dcTEMPAcCompanyID = vTEMPdtAcLANRONEXStockBalance.Columns.Add("AcCompanyID", GetType(String)) : dcTEMPAcCompanyID.MaxLength = 20 : dcTEMPAcCompanyID.AllowDBNull = False
        Dim dcTEMPAcLocationID = vTEMPdtAcLANRONEXStockBalance.Columns.Add("AcLocationID", GetType(String)) : dcTEMPAcLocationID.MaxLength = 20 : dcTEMPAcLocationID.AllowDBNull = False
        vTEMPdtAcLANRONEXStockBalance.PrimaryKey = New DataColumn() {dcTEMPAcStockID, dcTEMPAcStockUOMID, dcTEMPAcLocationID, dcTEMPAcCompanyID}

        Return vTEMPdtAcLANRONEXStockBalance
    End Function

    ''' <summary>
    ''' Runs the stock apply procedure for one location and company through a parameterized EXEC
    ''' text command. It reads none of the in-memory tables, so rows that have not been saved to
    ''' staging first are not seen. It allows up to 30 minutes, and on error it returns False with
    ''' the message in paramError.
    ''' </summary>
    Public Function DoSaveToDatabase_ApplyNewOrChanges_Stocks(ByRef paramError As String, ByVal paramAcLocationID As String, ByVal paramAcCompanyID As String) As Boolean
        Dim vReturn As Boolean = False
        Using SqlCon As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                SqlCon.Open()
                Dim SqlComm As New SqlClient.SqlCommand("EXEC pfImportLANRONEX_AcStockCompanyAddNewUpdateExists @AcLocationID, @AcCompanyID", SqlCon)
                SqlComm.CommandType = CommandType.Text
                SqlComm.Parameters.AddWithValue("AcLocationID", paramAcLocationID)
                SqlComm.Parameters.AddWithValue("AcCompanyID", paramAcCompanyID)
                SqlComm.CommandTimeout = 1800
                SqlComm.ExecuteNonQuery()
                vReturn = True
            Catch ex As Exception
                paramError = ex.Message
                vReturn = False
            Finally
                SqlCon.Close()
            End Try
        End Using
        Return vReturn
    End Function

    ''' <summary>
    ''' Runs the stock-take procedure for one location and company in the same way as the stock
    ''' apply. It works on whatever balance rows the database already holds for that location.
    ''' </summary>
    Public Function DoSaveToDatabase_ApplyNewOrChanges_StocksBalance(ByRef paramError As String, ByVal paramAcLocationID As String, ByVal paramAcCompanyID As String) As Boolean
        Dim vReturn As Boolean = False
        Using SqlCon As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                SqlCon.Open()
                Dim SqlComm As New SqlClient.SqlCommand("EXEC pfImportLANRONEX_StockTakeByLocation @AcLocationID, @AcCompanyID", SqlCon)
                SqlComm.CommandType = CommandType.Text
                SqlComm.Parameters.AddWithValue("AcLocationID", paramAcLocationID)
                SqlComm.Parameters.AddWithValue("AcCompanyID", paramAcCompanyID)
                SqlComm.CommandTimeout = 1800
                SqlComm.ExecuteNonQuery()
                vReturn = True
            Catch ex As Exception
                paramError = ex.Message
                vReturn = False
            Finally
                SqlCon.Close()
            End Try
        End Using
        Return vReturn
    End Function
#End Region

#Region "GSS POS CASH SALES"

    ''' <summary>
    ''' Records the sync outcome for one POS cash sale document through a stored procedure. Any
    ''' exception, including a connection failure, only yields False; no message is passed back, so
    ''' a caller needing the reason must look elsewhere.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status(ByVal paramDocumentNo As String,
                                       ByVal paramAcIntegrationProjectMID As String,
                                       ByVal paramLastSyncDate As DateTime,
                                       ByVal paramSyncStartTime As DateTime,
                                       ByVal paramSyncEndTime As DateTime,
                                       ByVal paramSyncStatus As String,
                                       ByVal paramSyncLog As String,
                                       ByVal paramSyncTriggerMethod As String,
                                       ByVal paramSyncBy As String,
                                       ByVal paramResponseStatus As String,
                                       ByVal paramResponseMessage As String,
                                       ByVal paramRequestMessageJson As String) As Boolean
        Dim vReturn As Boolean = False
        Using SqlCon As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                SqlCon.Open()
                'update sync results back to pos cash sales 
                Dim SqlComm As New SqlClient.SqlCommand("pfAcLANRONEXUploadCashSalesUpdateSyncStatus", SqlCon)
                SqlComm.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                SqlComm.Parameters.AddWithValue("AcIntegrationProjectMID", paramAcIntegrationProjectMID)
                ' AddWithValue maps DateTime to SQL datetime, whose range starts in the year 1753.
                ' A DateTime.MinValue passed for any of the three times makes the call throw,
                ' which this method returns as False.
                SqlComm.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                SqlComm.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                SqlComm.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                SqlComm.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                SqlComm.Parameters.AddWithValue("SyncLog", paramSyncLog)
                SqlComm.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                SqlComm.Parameters.AddWithValue("SyncBy", paramSyncBy)
                SqlComm.Parameters.AddWithValue("ResponseStatus", paramResponseStatus)
                SqlComm.Parameters.AddWithValue("ResponseMessage", paramResponseMessage)
                SqlComm.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)
                ' The command text is a procedure name, so StoredProcedure must be set before
                ' ExecuteNonQuery. It is set after the parameters here, which works because only
                ' execution reads it.
                SqlComm.CommandType = CommandType.StoredProcedure
                SqlComm.CommandTimeout = COMMAND_TIME_OUT
                SqlComm.ExecuteNonQuery()

                vReturn = True
            Catch ex As Exception
                vReturn = False
            Finally
                SqlCon.Close()
            End Try
        End Using
        Return vReturn
    End Function

    ''' <summary>
    ''' Records the confirm-sales sync outcome for one document through a separate procedure with
    ''' ConfirmSales-prefixed parameter names. It works like the cash sale status method, including
    ''' the one-hour timeout, the datetime range limit and returning False without a message on any
    ''' error.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_POS_Cash_Sales_In_Sync_Status_ConfirmSales(ByVal paramDocumentNo As String,
                                       ByVal paramAcIntegrationProjectMID As String,
                                       ByVal paramConfirmSalesLastSyncDate As DateTime,
                                       ByVal paramConfirmSalesSyncStartTime As DateTime,
                                       ByVal paramConfirmSalesSyncEndTime As DateTime,
                                       ByVal paramConfirmSalesSyncStatus As String,
                                       ByVal paramConfirmSalesSyncLog As String,
                                       ByVal paramConfirmSalesSyncTriggerMethod As String,
                                       ByVal paramConfirmSalesSyncBy As String,
                                       ByVal paramConfirmSalesResponseStatus As String,
                                       ByVal paramConfirmSalesResponseMessage As String,
                                       ByVal paramConfirmSalesRequestMessageJson As String) As Boolean
        Dim vReturn As Boolean = False
        Using SqlCon As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                SqlCon.Open()
                'update sync results back to pos ConfirmSales 
                Dim SqlComm As New SqlClient.SqlCommand("pfAcLANRONEXUploadCashSalesUpdateConfirmSalesSyncStatus", SqlCon)
                SqlComm.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                SqlComm.Parameters.AddWithValue("AcIntegrationProjectMID", paramAcIntegrationProjectMID)
                SqlComm.Parameters.AddWithValue("ConfirmSalesLastSyncDate", paramConfirmSalesLastSyncDate)
                SqlComm.Parameters.AddWithValue("ConfirmSalesSyncStartTime", paramConfirmSalesSyncStartTime)
                SqlComm.Parameters.AddWithValue("ConfirmSalesSyncEndTime", paramConfirmSalesSyncEndTime)
                SqlComm.Parameters.AddWithValue("ConfirmSalesSyncStatus", paramConfirmSalesSyncStatus)
                SqlComm.Parameters.AddWithValue("ConfirmSalesSyncLog", paramConfirmSalesSyncLog)
                SqlComm.Parameters.AddWithValue("ConfirmSalesSyncTriggerMethod", paramConfirmSalesSyncTriggerMethod)
                SqlComm.Parameters.AddWithValue("ConfirmSalesSyncBy", paramConfirmSalesSyncBy)
                SqlComm.Parameters.AddWithValue("ConfirmSalesResponseStatus", paramConfirmSalesResponseStatus)
                SqlComm.Parameters.AddWithValue("ConfirmSalesResponseMessage", paramConfirmSalesResponseMessage)
                SqlComm.Parameters.AddWithValue("ConfirmSalesRequestMessageJson", paramConfirmSalesRequestMessageJson)
                SqlComm.CommandType = CommandType.StoredProcedure
                SqlComm.CommandTimeout = COMMAND_TIME_OUT
                SqlComm.ExecuteNonQuery()

                vReturn = True
            Catch ex As Exception
                vReturn = False
            Finally
                SqlCon.Close()
            End Try
        End Using
        Return vReturn
    End Function

#End Region

End Class

Imports System.Data.SqlClient
Imports ValbeRo.EldeNix.DynaMod.Models

Partial Public Class SmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Writes one refund note as new rows: one header row, one row per detail item, and exactly one
    ''' payment row. It inserts through data adapters whose INSERT commands are generated from the
    ''' table schema. Returns True only when all three inserts finish without an exception. On any
    ''' exception it returns False and puts the exception message in paramError. Only the buyer
    ''' e-invoice fields of the header can come from paramAcCusRefundNoteMFromExcel; every other
    ''' column comes from the entity objects. The entity arguments are read and never reassigned.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusRefundNoteM As AcCusRefundNoteM,
                                      ByRef paramMyAcCusRefundNoteD As List(Of AcCusRefundNoteD),
                                      ByRef paramMyAcCusRefundNotePay As AcCusRefundNotePay,
                                      ByRef paramError As String,
                                      ByRef paramAcCusRefundNoteMFromExcel As DataTable) As Boolean
        ' The result stays False unless every step below completes.
        DoSaveToDatabase = False

        ' The Try covers every step from loading the schemas to the commit. A database error, a
        ' column name not in a loaded schema, a value that won't convert to its column type, or a
        ' failed spreadsheet lookup all end in the Catch below, which returns False with the
        ' message.
        Try
            ' The condition is never true, so Fill returns no rows but still loads the full column
            ' schema. That schema lets the later rows be addressed by column name, and lets the
            ' command builders generate INSERT statements for every column.
            Dim vSQLQueryM = "SELECT * FROM AcCusRefundNoteM WHERE 1 = 2"
            ' The detail query uses the same never-true condition. It loads every AcCusRefundNoteD
            ' column, so each item row below can be filled by column name.
            Dim vSQLQueryD = "SELECT * FROM AcCusRefundNoteD WHERE 1 = 2"
            ' The payment query loads the AcCusRefundNotePay columns in the same way. Its adapter
            ' later inserts only the single row built near the end.
            Dim vSQLQueryPay = "SELECT * FROM AcCusRefundNotePay WHERE 1 = 2"

            ' Fill opens the closed connection itself and closes it again. The inserts run on the
            ' connection opened below, inside one transaction. Using disposes the connection
            ' before the Catch block runs, including after a failure.
            Using vMyDBConnection As New SqlConnection(myDBConnection.DBConnectionString)
                ' The adapter keeps this SELECT as its SelectCommand, which is used twice. Fill
                ' uses it here for the schema, and the builder uses it when GetInsertCommand
                ' derives the INSERT text inside the transaction. That second use is why its
                ' Transaction is set there.
                Dim vSQLAdapterM As New SqlDataAdapter(vSQLQueryM, vMyDBConnection)
                ' The builder attaches to the adapter and supplies the INSERT command used by
                ' Update. It needs a single-table SELECT, which is why each table has its own
                ' adapter and builder. Its INSERT command is taken below, before Update is called.
                Dim vSQLCmdBuilderM As New SqlCommandBuilder(vSQLAdapterM)

                ' The detail adapter and builder mirror the header pair. All three adapters use
                ' the same connection object, so the one transaction begun later covers every
                ' insert.
                Dim vSQLAdapterD As New SqlDataAdapter(vSQLQueryD, vMyDBConnection)
                ' This builder derives the detail INSERT from the AcCusRefundNoteD SELECT above.
                Dim vSQLCmdBuilderD As New SqlCommandBuilder(vSQLAdapterD)

                ' This adapter is for the payment table. Like the other two, it is only used to
                ' read the schema and then to insert.
                Dim vSQLAdapterPay As New SqlDataAdapter(vSQLQueryPay, vMyDBConnection)
                ' This builder derives the payment INSERT from the payment SELECT.
                Dim vSQLCmdBuilderPay As New SqlCommandBuilder(vSQLAdapterPay)

                ' The DataTable name is only a label. The database table that receives the rows is
                ' fixed by the adapter's SELECT and the INSERT derived from it.
                Dim vDataTableM As New DataTable("AcCusRefundNoteM")
                ' Default Fill settings add the table's columns to the empty DataTable. Each Fill
                ' is a separate round trip that returns zero rows.
                vSQLAdapterM.Fill(vDataTableM)

                ' This is the detail table. It receives one row per item in
                ' paramMyAcCusRefundNoteD.
                Dim vDataTableD As New DataTable("AcCusRefundNoteD")
                ' The connection is still closed here, so these schema reads run before the
                ' transaction begun below and outside it.
                vSQLAdapterD.Fill(vDataTableD)

                ' This is the payment table. It receives exactly one row.
                Dim vDataTablePay As New DataTable("AcCusRefundNotePay")
                ' After this point all three tables have columns but no rows. The column types
                ' loaded here decide how each assigned value is converted. A value that can't be
                ' stored in its column's type raises an ArgumentException, and the method returns
                ' False.
                vSQLAdapterPay.Fill(vDataTablePay)

                ' NewRow gives a detached row with the table's columns. It becomes an insert only
                ' after Rows.Add marks it as Added.
                Dim vDataRowM = vDataTableM.NewRow()

                ' The empty default is overwritten on the next statement. The variable matters
                ' only because its emptiness chooses the source of each overridable buyer field
                ' below.
                Dim vEInvoiceRegTIN_Buyer As String = ""

                ' Only the first spreadsheet row is read. An empty table or a missing
                ' EInvoiceRegTIN_Buyer column throws here and the method returns False. A DBNull
                ' cell becomes "" through ToString, so an empty cell counts as no buyer TIN and
                ' every buyer field keeps the entity value.
                vEInvoiceRegTIN_Buyer = paramAcCusRefundNoteMFromExcel.Rows(0).Item("EInvoiceRegTIN_Buyer").ToString

                ' Populate the DataRowM with data from the entity object
                vDataRowM("AcCusRefundNoteMID") = paramMyAcCusRefundNoteM.AcCusRefundNoteMID
                ' Header columns are set by name. A name missing from the loaded schema throws.
                ' Renaming a database column or an entity property therefore means changing the
                ' matching line here, or the whole save fails.
                vDataRowM("AcCustomerID") = paramMyAcCusRefundNoteM.AcCustomerID
                vDataRowM("AcLocationID") = paramMyAcCusRefundNoteM.AcLocationID
                ' DocumentDate is written with no Nothing check, unlike the optional dates further
                ' down, which are mapped to DBNull.
                vDataRowM("DocumentDate") = paramMyAcCusRefundNoteM.DocumentDate
                vDataRowM("AcTermID") = paramMyAcCusRefundNoteM.AcTermID
                vDataRowM("AcSalesmanID") = paramMyAcCusRefundNoteM.AcSalesmanID
                vDataRowM("DocumentItemGrossTotal") = paramMyAcCusRefundNoteM.DocumentItemGrossTotal
                vDataRowM("DocumentItemDiscountTotal") = paramMyAcCusRefundNoteM.DocumentItemDiscountTotal
                ' Item totals, discounts and net amounts are copied as given. This method doesn't
                ' recompute any of them or check them against each other or against the detail
                ' rows.
                vDataRowM("DocumentItemTotalPrice") = paramMyAcCusRefundNoteM.DocumentItemTotalPrice
                vDataRowM("DocumentDiscountType") = paramMyAcCusRefundNoteM.DocumentDiscountType
                vDataRowM("DocumentDiscountAmount") = paramMyAcCusRefundNoteM.DocumentDiscountAmount
                vDataRowM("DocumentNetAmount") = paramMyAcCusRefundNoteM.DocumentNetAmount
                vDataRowM("DocumentCentBalance") = paramMyAcCusRefundNoteM.DocumentCentBalance
                vDataRowM("DocumentFinalAmount") = paramMyAcCusRefundNoteM.DocumentFinalAmount
                vDataRowM("AcCurrencyID") = paramMyAcCusRefundNoteM.AcCurrencyID
                ' CurrencyRate is stored as is. The local amounts that follow are also copied, not
                ' derived from this rate, so no conversion happens in this method.
                vDataRowM("CurrencyRate") = paramMyAcCusRefundNoteM.CurrencyRate
                vDataRowM("DocumentLocalItemTotalPrice") = paramMyAcCusRefundNoteM.DocumentLocalItemTotalPrice
                vDataRowM("DocumentLocalDiscountAmount") = paramMyAcCusRefundNoteM.DocumentLocalDiscountAmount
                vDataRowM("DocumentLocalNetAmount") = paramMyAcCusRefundNoteM.DocumentLocalNetAmount
                vDataRowM("DocumentLocalCentBalance") = paramMyAcCusRefundNoteM.DocumentLocalCentBalance
                vDataRowM("DocumentLocalFinalAmount") = paramMyAcCusRefundNoteM.DocumentLocalFinalAmount
                ' The link to a customer invoice is copied from the entity. Nothing here looks up
                ' or checks that invoice.
                vDataRowM("AcCusInvoiceMID") = paramMyAcCusRefundNoteM.AcCusInvoiceMID
                vDataRowM("DocumentReason") = paramMyAcCusRefundNoteM.DocumentReason
                vDataRowM("RefDocumentNo") = paramMyAcCusRefundNoteM.RefDocumentNo
                vDataRowM("DocumentRemark") = paramMyAcCusRefundNoteM.DocumentRemark
                vDataRowM("ExtraRemark1") = paramMyAcCusRefundNoteM.ExtraRemark1
                vDataRowM("ExtraRemark2") = paramMyAcCusRefundNoteM.ExtraRemark2
                vDataRowM("ExtraRemark3") = paramMyAcCusRefundNoteM.ExtraRemark3
                vDataRowM("ExtraRemark4") = paramMyAcCusRefundNoteM.ExtraRemark4
                vDataRowM("DocumentNote") = paramMyAcCusRefundNoteM.DocumentNote
                ' The row is inserted whatever IsCancel holds. No step in this method branches on
                ' it.
                vDataRowM("IsCancel") = paramMyAcCusRefundNoteM.IsCancel
                vDataRowM("DocumentYourReference") = paramMyAcCusRefundNoteM.DocumentYourReference
                vDataRowM("ShipToRemark") = paramMyAcCusRefundNoteM.ShipToRemark
                vDataRowM("ShipToShipVia") = paramMyAcCusRefundNoteM.ShipToShipVia
                vDataRowM("ShipToAddress1") = paramMyAcCusRefundNoteM.ShipToAddress1
                vDataRowM("ShipToAddress2") = paramMyAcCusRefundNoteM.ShipToAddress2
                vDataRowM("ShipToAddress3") = paramMyAcCusRefundNoteM.ShipToAddress3
                vDataRowM("ShipToAddress4") = paramMyAcCusRefundNoteM.ShipToAddress4
                vDataRowM("ShipToPhone1") = paramMyAcCusRefundNoteM.ShipToPhone1
                vDataRowM("ShipToPhone2") = paramMyAcCusRefundNoteM.ShipToPhone2
                vDataRowM("ShipToFax") = paramMyAcCusRefundNoteM.ShipToFax
                vDataRowM("ShipToContact1") = paramMyAcCusRefundNoteM.ShipToContact1
                vDataRowM("ShipToContact2") = paramMyAcCusRefundNoteM.ShipToContact2
                vDataRowM("ShipToAttention") = paramMyAcCusRefundNoteM.ShipToAttention
                ' The audit fields come from the entity. This method stamps neither the current
                ' user nor the current time.
                vDataRowM("CreateBy") = paramMyAcCusRefundNoteM.CreateBy
                vDataRowM("CreateDate") = paramMyAcCusRefundNoteM.CreateDate
                vDataRowM("EditBy") = paramMyAcCusRefundNoteM.EditBy
                vDataRowM("EditDate") = paramMyAcCusRefundNoteM.EditDate
                ' Stamp is copied as given, like the other audit values.
                vDataRowM("Stamp") = paramMyAcCusRefundNoteM.Stamp
                vDataRowM("AcCountryID") = paramMyAcCusRefundNoteM.AcCountryID
                vDataRowM("AcCompanyID") = paramMyAcCusRefundNoteM.AcCompanyID
                vDataRowM("IsEnableGST") = paramMyAcCusRefundNoteM.IsEnableGST
                vDataRowM("DocumentItemGrossTotalWithGST") = paramMyAcCusRefundNoteM.DocumentItemGrossTotalWithGST
                vDataRowM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusRefundNoteM.DocumentItemGrossTotalWithoutGST
                vDataRowM("DocumentItemDiscountAmountWithGST") = paramMyAcCusRefundNoteM.DocumentItemDiscountAmountWithGST
                vDataRowM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusRefundNoteM.DocumentItemDiscountAmountWithoutGST
                vDataRowM("DocumentItemTotalPriceWithGST") = paramMyAcCusRefundNoteM.DocumentItemTotalPriceWithGST
                vDataRowM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusRefundNoteM.DocumentItemTotalPriceWithoutGST
                vDataRowM("DocumentItemGSTAmount") = paramMyAcCusRefundNoteM.DocumentItemGSTAmount
                vDataRowM("DocumentItemLocalGSTAmount") = paramMyAcCusRefundNoteM.DocumentItemLocalGSTAmount
                vDataRowM("DocumentLocalItemGrossTotal") = paramMyAcCusRefundNoteM.DocumentLocalItemGrossTotal
                vDataRowM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusRefundNoteM.DocumentLocalItemGrossTotalWithGST
                vDataRowM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusRefundNoteM.DocumentLocalItemGrossTotalWithoutGST
                vDataRowM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithGST
                vDataRowM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithoutGST
                ' The account numbers, department and job IDs on the header are copied directly.
                ' The detail and payment rows carry their own values for these, which are not
                ' compared with the header's.
                vDataRowM("AccountNoTrade") = paramMyAcCusRefundNoteM.AccountNoTrade
                vDataRowM("AcAccountDepartmentID") = paramMyAcCusRefundNoteM.AcAccountDepartmentID
                vDataRowM("AcAccountJobID") = paramMyAcCusRefundNoteM.AcAccountJobID
                vDataRowM("AccountNoDiscount") = paramMyAcCusRefundNoteM.AccountNoDiscount
                vDataRowM("AccountNoTax") = paramMyAcCusRefundNoteM.AccountNoTax
                vDataRowM("IsRoundCent") = paramMyAcCusRefundNoteM.IsRoundCent
                vDataRowM("ExportDeclarationNumber") = paramMyAcCusRefundNoteM.ExportDeclarationNumber
                vDataRowM("IsEnableSVT") = paramMyAcCusRefundNoteM.IsEnableSVT
                vDataRowM("IsEnableSLT") = paramMyAcCusRefundNoteM.IsEnableSLT
                vDataRowM("SSTExemptionCertNumber") = paramMyAcCusRefundNoteM.SSTExemptionCertNumber
                vDataRowM("AcShippingMethodID") = paramMyAcCusRefundNoteM.AcShippingMethodID
                ' The e-invoice enable flag is only stored. The spreadsheet override of buyer
                ' fields below depends only on the buyer TIN, not on this flag.
                vDataRowM("IsEnableEInvoiceMYS") = paramMyAcCusRefundNoteM.IsEnableEInvoiceMYS
                vDataRowM("AcEInvoiceDocumentFlowID") = paramMyAcCusRefundNoteM.AcEInvoiceDocumentFlowID
                vDataRowM("AcEInvoiceDocumentStatusID") = paramMyAcCusRefundNoteM.AcEInvoiceDocumentStatusID
                ' The three e-invoice status IDs are copied without a Nothing check, so each is
                ' stored as the entity holds it.
                vDataRowM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusRefundNoteM.AcEInvoiceDocumentOverallStatusID
                ' Nullable dates are mapped to DBNull explicitly so a missing value is stored as
                ' SQL NULL. The same pattern is used for every optional date below.
                If paramMyAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then vDataRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value Else vDataRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                If paramMyAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then vDataRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value Else vDataRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                If paramMyAcCusRefundNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then vDataRowM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value Else vDataRowM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusRefundNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                If paramMyAcCusRefundNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then vDataRowM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value Else vDataRowM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusRefundNoteM.EInvoiceEligibleSubmitDateFrom
                If paramMyAcCusRefundNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then vDataRowM("EInvoiceEligibleSubmitDateTo") = DBNull.Value Else vDataRowM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusRefundNoteM.EInvoiceEligibleSubmitDateTo
                If paramMyAcCusRefundNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then vDataRowM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value Else vDataRowM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusRefundNoteM.EInvoiceEligibleScheduledSubmitDate
                If paramMyAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then vDataRowM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value Else vDataRowM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateFrom
                If paramMyAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then vDataRowM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value Else vDataRowM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateTo
                If paramMyAcCusRefundNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then vDataRowM("EInvoiceEligibleCancelDateFrom") = DBNull.Value Else vDataRowM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusRefundNoteM.EInvoiceEligibleCancelDateFrom
                ' Each From/To pair is checked one value at a time. One end can be NULL while the
                ' other holds a date, and no order between the two is checked.
                If paramMyAcCusRefundNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then vDataRowM("EInvoiceEligibleCancelDateTo") = DBNull.Value Else vDataRowM("EInvoiceEligibleCancelDateTo") = paramMyAcCusRefundNoteM.EInvoiceEligibleCancelDateTo
                ' The consolidated flag and the consolidated document number are both copied
                ' directly. Neither affects how the other columns are filled.
                vDataRowM("IsConsolidatedEInvoice") = paramMyAcCusRefundNoteM.IsConsolidatedEInvoice
                vDataRowM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusRefundNoteM.EInvoiceDocumentNumber_Consolidated
                ' The supplier name is taken from the entity on every path. The TIN test further
                ' down applies to buyer columns only.
                vDataRowM("EInvoiceRegName_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegName_Supplier
                ' VB's If operator evaluates only the branch it picks, so the spreadsheet column
                ' is read only when a TIN is present. Example: TIN "C1" with an empty name cell
                ' gives NULL if the cell is DBNull, not the entity's name. An empty TIN leaves the
                ' entity name even when the spreadsheet has no such column.
                vDataRowM("EInvoiceRegName_Buyer") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), paramAcCusRefundNoteMFromExcel.Rows(0).Item("EInvoiceRegName_Buyer"), paramMyAcCusRefundNoteM.EInvoiceRegName_Buyer)
                vDataRowM("EInvoiceRegTIN_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegTIN_Supplier
                vDataRowM("EInvoiceRegNumber_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegNumber_Supplier
                ' The supplier registration type and the per-type supplier numbers are copied
                ' together from the entity, so they stay as consistent as the entity makes them.
                vDataRowM("EInvoiceSupplierIsMalaysian") = paramMyAcCusRefundNoteM.EInvoiceSupplierIsMalaysian
                vDataRowM("EInvoiceSupplierRegType") = paramMyAcCusRefundNoteM.EInvoiceSupplierRegType
                vDataRowM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusRefundNoteM.EInvoiceSupplierRegNumber_NRIC
                vDataRowM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusRefundNoteM.EInvoiceSupplierRegNumber_PASSPORT
                vDataRowM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusRefundNoteM.EInvoiceSupplierRegNumber_BRN
                vDataRowM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusRefundNoteM.EInvoiceSupplierRegNumber_ARMY
                vDataRowM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegSSTNumber_Supplier
                vDataRowM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                vDataRowM("EInvoiceRegEmail_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegEmail_Supplier
                vDataRowM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusRefundNoteM.AcEInvoiceSupplierMSICID_Supplier
                ' This is the last supplier field before the buyer block. Every supplier e-invoice
                ' value in this header comes from paramMyAcCusRefundNoteM.
                vDataRowM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                ' When present, the TIN is written as the trimmed-to-string value read above, not
                ' the raw spreadsheet cell object.
                vDataRowM("EInvoiceRegTIN_Buyer") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), vEInvoiceRegTIN_Buyer, paramMyAcCusRefundNoteM.EInvoiceRegTIN_Buyer)
                ' This is the same TIN-gated choice. The raw cell object is stored and converted
                ' to the column type, so a numeric cell such as 12345 becomes text if the column
                ' is a string column.
                vDataRowM("EInvoiceRegNumber_Buyer") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), paramAcCusRefundNoteMFromExcel.Rows(0).Item("EInvoiceRegNumber_Buyer"), paramMyAcCusRefundNoteM.EInvoiceRegNumber_Buyer)
                ' This flag is always taken from the entity, even when the buyer registration type
                ' on the next line comes from the spreadsheet.
                vDataRowM("EInvoiceBuyerIsMalaysian") = paramMyAcCusRefundNoteM.EInvoiceBuyerIsMalaysian
                ' When a TIN is present, a spreadsheet registration type can end up beside
                ' per-type numbers taken from the entity. The code doesn't reconcile the two.
                vDataRowM("EInvoiceBuyerRegType") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), paramAcCusRefundNoteMFromExcel.Rows(0).Item("EInvoiceBuyerRegType"), paramMyAcCusRefundNoteM.EInvoiceBuyerRegType)
                ' The per-type buyer registration numbers and the buyer SST number are always
                ' taken from the entity, whatever the spreadsheet holds.
                vDataRowM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusRefundNoteM.EInvoiceBuyerRegNumber_NRIC
                ' This one is copied from the entity, like the NRIC number above, whatever the
                ' registration type says.
                vDataRowM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusRefundNoteM.EInvoiceBuyerRegNumber_PASSPORT
                vDataRowM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusRefundNoteM.EInvoiceBuyerRegNumber_BRN
                vDataRowM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusRefundNoteM.EInvoiceBuyerRegNumber_ARMY
                vDataRowM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusRefundNoteM.EInvoiceRegSSTNumber_Buyer
                ' The buyer email follows the TIN rule. When a TIN is present, a DBNull email cell
                ' is stored as NULL, not replaced by the entity email.
                vDataRowM("EInvoiceRegEmail_Buyer") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), paramAcCusRefundNoteMFromExcel.Rows(0).Item("EInvoiceRegEmail_Buyer"), paramMyAcCusRefundNoteM.EInvoiceRegEmail_Buyer)
                ' The supplier address lines, state and country are copied from the entity with no
                ' check, in contrast to the buyer address fields just after.
                vDataRowM("EInvoiceAddressLine0_Supplier") = paramMyAcCusRefundNoteM.EInvoiceAddressLine0_Supplier
                vDataRowM("EInvoiceAddressLine1_Supplier") = paramMyAcCusRefundNoteM.EInvoiceAddressLine1_Supplier
                vDataRowM("EInvoiceAddressLine2_Supplier") = paramMyAcCusRefundNoteM.EInvoiceAddressLine2_Supplier
                vDataRowM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusRefundNoteM.EInvoiceAddressPostalZone_Supplier
                vDataRowM("EInvoiceAddressCityName_Supplier") = paramMyAcCusRefundNoteM.EInvoiceAddressCityName_Supplier
                vDataRowM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusRefundNoteM.AcEInvoiceAddressStateID_Supplier
                vDataRowM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusRefundNoteM.AcEInvoiceAddressCountryID_Supplier
                ' The three buyer address lines each read their own spreadsheet column. With a TIN
                ' present, any one of them can be NULL while the others hold text.
                vDataRowM("EInvoiceAddressLine0_Buyer") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), paramAcCusRefundNoteMFromExcel.Rows(0).Item("EInvoiceAddressLine0_Buyer"), paramMyAcCusRefundNoteM.EInvoiceAddressLine0_Buyer)
                vDataRowM("EInvoiceAddressLine1_Buyer") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), paramAcCusRefundNoteMFromExcel.Rows(0).Item("EInvoiceAddressLine1_Buyer"), paramMyAcCusRefundNoteM.EInvoiceAddressLine1_Buyer)
                ' This is the third address line under the same rule. An empty TIN keeps all three
                ' entity lines together.
                vDataRowM("EInvoiceAddressLine2_Buyer") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), paramAcCusRefundNoteMFromExcel.Rows(0).Item("EInvoiceAddressLine2_Buyer"), paramMyAcCusRefundNoteM.EInvoiceAddressLine2_Buyer)
                ' The buyer postal zone is always taken from the entity, even when the other buyer
                ' address fields come from the spreadsheet.
                vDataRowM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusRefundNoteM.EInvoiceAddressPostalZone_Buyer
                ' The city comes from the spreadsheet when a TIN is present, but the postal zone
                ' above always comes from the entity. The two can therefore come from different
                ' sources.
                vDataRowM("EInvoiceAddressCityName_Buyer") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), paramAcCusRefundNoteMFromExcel.Rows(0).Item("EInvoiceAddressCityName_Buyer"), paramMyAcCusRefundNoteM.EInvoiceAddressCityName_Buyer)
                ' The state and country IDs are taken raw from the cell and converted to the ID
                ' column's type. A cell that holds text which can't convert throws, and the whole
                ' save returns False.
                vDataRowM("AcEInvoiceAddressStateID_Buyer") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), paramAcCusRefundNoteMFromExcel.Rows(0).Item("AcEInvoiceAddressStateID_Buyer"), paramMyAcCusRefundNoteM.AcEInvoiceAddressStateID_Buyer)
                vDataRowM("AcEInvoiceAddressCountryID_Buyer") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), paramAcCusRefundNoteMFromExcel.Rows(0).Item("AcEInvoiceAddressCountryID_Buyer"), paramMyAcCusRefundNoteM.AcEInvoiceAddressCountryID_Buyer)
                ' The supplier contact number always comes from the entity, while the buyer's,
                ' just below, follows the TIN rule.
                vDataRowM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegContactNumber_Supplier
                ' When the TIN is non-empty, the first spreadsheet row must also have these
                ' columns: EInvoiceRegName_Buyer, EInvoiceRegNumber_Buyer, EInvoiceBuyerRegType,
                ' EInvoiceRegEmail_Buyer, the three address lines, the city, the state ID, the
                ' country ID and this contact column. That is eleven columns beside the TIN. Any
                ' missing column throws.
                vDataRowM("EInvoiceRegContactNumber_Buyer") = If(Not String.IsNullOrEmpty(vEInvoiceRegTIN_Buyer), paramAcCusRefundNoteMFromExcel.Rows(0).Item("EInvoiceRegContactNumber_Buyer"), paramMyAcCusRefundNoteM.EInvoiceRegContactNumber_Buyer)
                vDataRowM("EInvoiceVersion") = paramMyAcCusRefundNoteM.EInvoiceVersion
                vDataRowM("AcEInvoiceDocumentTypeID") = paramMyAcCusRefundNoteM.AcEInvoiceDocumentTypeID
                ' The e-invoice document number is stored as given. Nothing here generates a
                ' number or checks that it is unique.
                vDataRowM("EInvoiceDocumentNumber") = paramMyAcCusRefundNoteM.EInvoiceDocumentNumber
                vDataRowM("EInvoiceValidationUUID_Original") = paramMyAcCusRefundNoteM.EInvoiceValidationUUID_Original
                vDataRowM("EInvoiceCancelReason") = paramMyAcCusRefundNoteM.EInvoiceCancelReason
                ' EInvoiceDate and EInvoiceDateTime are written directly, without the
                ' Nothing-to-DBNull mapping used for the validation and submission dates.
                vDataRowM("EInvoiceDate") = paramMyAcCusRefundNoteM.EInvoiceDate
                vDataRowM("EInvoiceDateTime") = paramMyAcCusRefundNoteM.EInvoiceDateTime
                vDataRowM("EInvoiceIssuerDigitalSignature") = paramMyAcCusRefundNoteM.EInvoiceIssuerDigitalSignature
                vDataRowM("AcEInvoiceCurrencyID") = paramMyAcCusRefundNoteM.AcEInvoiceCurrencyID
                vDataRowM("EInvoiceCurrencyRate") = paramMyAcCusRefundNoteM.EInvoiceCurrencyRate
                vDataRowM("AcEInvoiceBillingFrequencyID") = paramMyAcCusRefundNoteM.AcEInvoiceBillingFrequencyID
                ' The start and end of the billing period are mapped on their own. One can be NULL
                ' while the other is set, and no start-before-end check is made.
                If paramMyAcCusRefundNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then vDataRowM("EInvoiceBillingPeriodStartDate") = DBNull.Value Else vDataRowM("EInvoiceBillingPeriodStartDate") = paramMyAcCusRefundNoteM.EInvoiceBillingPeriodStartDate
                If paramMyAcCusRefundNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then vDataRowM("EInvoiceBillingPeriodEndDate") = DBNull.Value Else vDataRowM("EInvoiceBillingPeriodEndDate") = paramMyAcCusRefundNoteM.EInvoiceBillingPeriodEndDate
                vDataRowM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusRefundNoteM.AcEInvoiceItemTaxTypeID_Document
                ' The tax totals per tax type are copied, not summed from the detail items' tax
                ' amounts.
                vDataRowM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusRefundNoteM.EInvoiceDocumentTaxAmountPerTaxType
                vDataRowM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusRefundNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                vDataRowM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusRefundNoteM.EInvoiceDocumentTaxExemptionDetails
                vDataRowM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusRefundNoteM.EInvoiceDocumentAmountExemptedFromTax
                vDataRowM("EInvoiceTotalExcludingTax") = paramMyAcCusRefundNoteM.EInvoiceTotalExcludingTax
                vDataRowM("EInvoiceTotalIncludingTax") = paramMyAcCusRefundNoteM.EInvoiceTotalIncludingTax
                vDataRowM("EInvoiceTotalNetAmount") = paramMyAcCusRefundNoteM.EInvoiceTotalNetAmount
                vDataRowM("EInvoiceTotalDiscountValue") = paramMyAcCusRefundNoteM.EInvoiceTotalDiscountValue
                vDataRowM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusRefundNoteM.EInvoiceTotalFeeChargeAmount
                vDataRowM("EInvoiceTotalTaxAmount") = paramMyAcCusRefundNoteM.EInvoiceTotalTaxAmount
                vDataRowM("EInvoiceTotalPayableAmount") = paramMyAcCusRefundNoteM.EInvoiceTotalPayableAmount
                vDataRowM("EInvoiceRoundingAmount") = paramMyAcCusRefundNoteM.EInvoiceRoundingAmount
                vDataRowM("AcEInvoicePaymentModeID") = paramMyAcCusRefundNoteM.AcEInvoicePaymentModeID
                vDataRowM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusRefundNoteM.EInvoiceSupplierBankAccountNumber
                vDataRowM("EInvoicePaymentTerms") = paramMyAcCusRefundNoteM.EInvoicePaymentTerms
                vDataRowM("EInvoicePrePaymentAmount") = paramMyAcCusRefundNoteM.EInvoicePrePaymentAmount
                ' The two prepayment dates are null-mapped one at a time, while the prepayment
                ' amount and reference number are copied directly.
                If paramMyAcCusRefundNoteM.EInvoicePrePaymentDate Is Nothing Then vDataRowM("EInvoicePrePaymentDate") = DBNull.Value Else vDataRowM("EInvoicePrePaymentDate") = paramMyAcCusRefundNoteM.EInvoicePrePaymentDate
                If paramMyAcCusRefundNoteM.EInvoicePrePaymentDateTime Is Nothing Then vDataRowM("EInvoicePrePaymentDateTime") = DBNull.Value Else vDataRowM("EInvoicePrePaymentDateTime") = paramMyAcCusRefundNoteM.EInvoicePrePaymentDateTime
                vDataRowM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusRefundNoteM.EInvoicePrePaymentReferenceNumber
                vDataRowM("EInvoiceBillReferenceNumber") = paramMyAcCusRefundNoteM.EInvoiceBillReferenceNumber
                vDataRowM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusRefundNoteM.EInvoiceIsShippingRecipientApplicable
                vDataRowM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusRefundNoteM.EInvoiceIsBillingSameAsShipping
                vDataRowM("EInvoiceShippingRecipientName") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientName
                vDataRowM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine0
                vDataRowM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine1
                vDataRowM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine2
                vDataRowM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientAddressPostalZone
                vDataRowM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientAddressCityName
                vDataRowM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusRefundNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                vDataRowM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusRefundNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                vDataRowM("EInvoiceShippingRecipientTIN") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientTIN
                vDataRowM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber
                vDataRowM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientIsMalaysian
                vDataRowM("EInvoiceShippingRecipientRegType") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegType
                vDataRowM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                vDataRowM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                vDataRowM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_BRN
                vDataRowM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                vDataRowM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusRefundNoteM.EInvoiceCustomsFormReferenceNumber
                vDataRowM("EInvoiceIncoterms") = paramMyAcCusRefundNoteM.EInvoiceIncoterms
                vDataRowM("EInvoiceFreeTradeAgreement") = paramMyAcCusRefundNoteM.EInvoiceFreeTradeAgreement
                vDataRowM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusRefundNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                vDataRowM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusRefundNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                vDataRowM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusRefundNoteM.EInvoiceAdditionalDiscountAmount
                vDataRowM("EInvoiceAdditionalFeeAmount") = paramMyAcCusRefundNoteM.EInvoiceAdditionalFeeAmount
                vDataRowM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusRefundNoteM.EInvoiceOtherChargesIsEnabled
                vDataRowM("EInvoiceOtherChargesAmount") = paramMyAcCusRefundNoteM.EInvoiceOtherChargesAmount
                vDataRowM("EInvoiceOtherChargesReason") = paramMyAcCusRefundNoteM.EInvoiceOtherChargesReason
                ' The submission and validation UUIDs are stored as carried by the entity. This
                ' method submits nothing and only writes whatever e-invoice state it receives.
                vDataRowM("EInvoiceSubmissionUUID") = paramMyAcCusRefundNoteM.EInvoiceSubmissionUUID
                vDataRowM("EInvoiceValidationUUID") = paramMyAcCusRefundNoteM.EInvoiceValidationUUID
                ' The validation date and time use the DBNull mapping, so a header that was never
                ' validated stores NULL for both.
                If paramMyAcCusRefundNoteM.EInvoiceValidationDateTime Is Nothing Then vDataRowM("EInvoiceValidationDateTime") = DBNull.Value Else vDataRowM("EInvoiceValidationDateTime") = paramMyAcCusRefundNoteM.EInvoiceValidationDateTime
                If paramMyAcCusRefundNoteM.EInvoiceValidationDate Is Nothing Then vDataRowM("EInvoiceValidationDate") = DBNull.Value Else vDataRowM("EInvoiceValidationDate") = paramMyAcCusRefundNoteM.EInvoiceValidationDate
                vDataRowM("EInvoiceValidationLink") = paramMyAcCusRefundNoteM.EInvoiceValidationLink
                vDataRowM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentUUID
                vDataRowM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                vDataRowM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentIsRejected
                vDataRowM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                vDataRowM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                vDataRowM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                vDataRowM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                ' Each request and response block stores its date with the DBNull mapping. The
                ' matching By and Body values are copied as given.
                If paramMyAcCusRefundNoteM.EInvoiceSubmissionRequestDate Is Nothing Then vDataRowM("EInvoiceSubmissionRequestDate") = DBNull.Value Else vDataRowM("EInvoiceSubmissionRequestDate") = paramMyAcCusRefundNoteM.EInvoiceSubmissionRequestDate
                vDataRowM("EInvoiceSubmissionRequestBy") = paramMyAcCusRefundNoteM.EInvoiceSubmissionRequestBy
                vDataRowM("EInvoiceSubmissionRequestBody") = paramMyAcCusRefundNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseDate Is Nothing Then vDataRowM("EInvoiceSubmissionResponseDate") = DBNull.Value Else vDataRowM("EInvoiceSubmissionResponseDate") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseDate
                vDataRowM("EInvoiceSubmissionResponseBy") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseBy
                vDataRowM("EInvoiceSubmissionResponseBody") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseBody
                vDataRowM("EInvoiceSubmissionResponseIsError") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseIsError
                ' The HTTP status code and error details are stored as given. This method doesn't
                ' read or act on them.
                vDataRowM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                vDataRowM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseErrorCode
                vDataRowM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseErrorMessage
                vDataRowM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseErrorTarget
                vDataRowM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseErrorDetails
                ' The get-submission block repeats the same pattern: a nullable request date, then
                ' By, Body and error fields copied directly.
                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then vDataRowM("EInvoiceGetSubmissionRequestDate") = DBNull.Value Else vDataRowM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionRequestDate
                vDataRowM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionRequestBy
                vDataRowM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then vDataRowM("EInvoiceGetSubmissionResponseDate") = DBNull.Value Else vDataRowM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseDate
                vDataRowM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseBy
                vDataRowM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseBody
                vDataRowM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseIsError
                vDataRowM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                vDataRowM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorCode
                vDataRowM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorMessage
                vDataRowM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorTarget
                vDataRowM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorDetails
                vDataRowM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                ' The document count is copied and not compared with the number of detail rows
                ' inserted below.
                vDataRowM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then vDataRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value Else vDataRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                vDataRowM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputOverallStatus
                vDataRowM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                vDataRowM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                vDataRowM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                vDataRowM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                vDataRowM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                vDataRowM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                vDataRowM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                vDataRowM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                vDataRowM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                vDataRowM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                ' The issued, received and validated timestamps are null-mapped one at a time. Any
                ' subset of the three can be NULL.
                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then vDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value Else vDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then vDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value Else vDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then vDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value Else vDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                vDataRowM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                vDataRowM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                vDataRowM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                vDataRowM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                vDataRowM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then vDataRowM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value Else vDataRowM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then vDataRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value Else vDataRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                vDataRowM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                vDataRowM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                ' The cancel request and response fields follow the same pattern as submission.
                ' Only the two dates get the DBNull mapping.
                If paramMyAcCusRefundNoteM.EInvoiceCancelRequestDate Is Nothing Then vDataRowM("EInvoiceCancelRequestDate") = DBNull.Value Else vDataRowM("EInvoiceCancelRequestDate") = paramMyAcCusRefundNoteM.EInvoiceCancelRequestDate
                vDataRowM("EInvoiceCancelRequestBy") = paramMyAcCusRefundNoteM.EInvoiceCancelRequestBy
                vDataRowM("EInvoiceCancelRequestBody") = paramMyAcCusRefundNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusRefundNoteM.EInvoiceCancelResponseDate Is Nothing Then vDataRowM("EInvoiceCancelResponseDate") = DBNull.Value Else vDataRowM("EInvoiceCancelResponseDate") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseDate
                vDataRowM("EInvoiceCancelResponseBy") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseBy
                vDataRowM("EInvoiceCancelResponseBody") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseBody
                vDataRowM("EInvoiceCancelResponseIsError") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseIsError
                vDataRowM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                vDataRowM("EInvoiceCancelResponseErrorCode") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseErrorCode
                vDataRowM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseErrorMessage
                vDataRowM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseErrorTarget
                vDataRowM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseErrorDetails
                vDataRowM("EInvoiceProcessStamp") = paramMyAcCusRefundNoteM.EInvoiceProcessStamp
                vDataRowM("EInvoiceProcessName") = paramMyAcCusRefundNoteM.EInvoiceProcessName
                vDataRowM("EInvoiceProcessBy") = paramMyAcCusRefundNoteM.EInvoiceProcessBy
                ' The process start and end dates are null-mapped separately from the process log,
                ' name and user, which are copied directly.
                If paramMyAcCusRefundNoteM.EInvoiceProcessStartDate Is Nothing Then vDataRowM("EInvoiceProcessStartDate") = DBNull.Value Else vDataRowM("EInvoiceProcessStartDate") = paramMyAcCusRefundNoteM.EInvoiceProcessStartDate
                If paramMyAcCusRefundNoteM.EInvoiceProcessEndDate Is Nothing Then vDataRowM("EInvoiceProcessEndDate") = DBNull.Value Else vDataRowM("EInvoiceProcessEndDate") = paramMyAcCusRefundNoteM.EInvoiceProcessEndDate
                vDataRowM("EInvoiceProcessLog") = paramMyAcCusRefundNoteM.EInvoiceProcessLog
                vDataRowM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusRefundNoteM.EInvoiceSEPSelfServiceUrl
                vDataRowM("EInvoiceMatchType") = paramMyAcCusRefundNoteM.EInvoiceMatchType
                vDataRowM("EInvoiceMatchDocumentNo") = paramMyAcCusRefundNoteM.EInvoiceMatchDocumentNo
                vDataRowM("EInvoiceMatchReferenceNumber") = paramMyAcCusRefundNoteM.EInvoiceMatchReferenceNumber
                ' The payment amounts on the header are copied. They are not checked against
                ' ItemPaymentAmount on the payment row built below.
                vDataRowM("DocumentPaymentAmount") = paramMyAcCusRefundNoteM.DocumentPaymentAmount
                vDataRowM("DocumentPaymentCurrencyAmount") = paramMyAcCusRefundNoteM.DocumentPaymentCurrencyAmount

                ' This is the only row in the header table, so the header Update issues exactly
                ' one INSERT.
                vDataTableM.Rows.Add(vDataRowM)

                ' Fill data rows for D table
                For Each itemD As AcCusRefundNoteD In paramMyAcCusRefundNoteD
                    ' Each item gets a fresh row with the detail columns. An empty list adds no
                    ' rows, and the detail Update then issues no INSERT. A list of three items
                    ' gives three INSERTs, in list order.
                    Dim vDataRowD = vDataTableD.NewRow()

                    ' Each item carries its own AcCusRefundNoteMID. The header's ID is not copied
                    ' onto the item here, so the items must already hold the header's ID to be
                    ' linked.
                    vDataRowD("AcCusRefundNoteDID") = itemD.AcCusRefundNoteDID
                    vDataRowD("AcCusRefundNoteMID") = itemD.AcCusRefundNoteMID
                    ' ItemNo and ItemDisplaySeq are copied as given. Rows keep the order in which
                    ' they are added to the table, but this method enforces neither uniqueness nor
                    ' sequence.
                    vDataRowD("ItemNo") = itemD.ItemNo
                    vDataRowD("ItemDisplaySeq") = itemD.ItemDisplaySeq
                    vDataRowD("AcCompanyID") = itemD.AcCompanyID
                    vDataRowD("AcStockID") = itemD.AcStockID
                    vDataRowD("AcStockUOMID") = itemD.AcStockUOMID
                    vDataRowD("ItemUnitPrice") = itemD.ItemUnitPrice
                    vDataRowD("ItemQuantity") = itemD.ItemQuantity
                    vDataRowD("ItemGrossTotal") = itemD.ItemGrossTotal
                    ' The same Nothing-to-DBNull mapping is applied to the optional item fields.
                    ' Fields written directly are expected to hold a value.
                    vDataRowD("ItemDiscountType") = If(itemD.ItemDiscountType Is Nothing, DBNull.Value, itemD.ItemDiscountType)
                    ' The discount amount is written directly, while the discount type above may
                    ' be NULL. A NULL type can therefore sit beside a non-zero amount.
                    vDataRowD("ItemDiscountAmount") = itemD.ItemDiscountAmount
                    vDataRowD("ItemTotalPrice") = itemD.ItemTotalPrice
                    vDataRowD("ItemCurrencyRate") = itemD.ItemCurrencyRate
                    vDataRowD("ItemLocalGrossTotal") = itemD.ItemLocalGrossTotal
                    vDataRowD("ItemLocalDiscountAmount") = itemD.ItemLocalDiscountAmount
                    vDataRowD("ItemLocalTotalPrice") = itemD.ItemLocalTotalPrice
                    vDataRowD("ItemRemark1") = If(itemD.ItemRemark1 Is Nothing, DBNull.Value, itemD.ItemRemark1)
                    vDataRowD("ItemRemark2") = If(itemD.ItemRemark2 Is Nothing, DBNull.Value, itemD.ItemRemark2)
                    vDataRowD("MatchIsActive") = itemD.MatchIsActive
                    vDataRowD("MatchType") = If(itemD.MatchType Is Nothing, DBNull.Value, itemD.MatchType)
                    vDataRowD("MatchDocumentNo") = If(itemD.MatchDocumentNo Is Nothing, DBNull.Value, itemD.MatchDocumentNo)
                    vDataRowD("MatchItemNo") = itemD.MatchItemNo
                    vDataRowD("CreateBy") = If(itemD.CreateBy Is Nothing, DBNull.Value, itemD.CreateBy)
                    ' On detail rows CreateDate and EditDate get the DBNull mapping. The header
                    ' writes its own CreateDate and EditDate directly.
                    vDataRowD("CreateDate") = If(itemD.CreateDate Is Nothing, DBNull.Value, itemD.CreateDate)
                    vDataRowD("EditBy") = If(itemD.EditBy Is Nothing, DBNull.Value, itemD.EditBy)
                    vDataRowD("EditDate") = If(itemD.EditDate Is Nothing, DBNull.Value, itemD.EditDate)
                    ' Stamp is copied for each item with no Nothing check, so each item must hold
                    ' a value its column accepts.
                    vDataRowD("Stamp") = itemD.Stamp
                    vDataRowD("AcTaxID") = If(itemD.AcTaxID Is Nothing, DBNull.Value, itemD.AcTaxID)
                    ' The GST flags and percent are stored as given. The with- and without-GST
                    ' amounts that follow are copied, not recalculated from ItemGSTPercent.
                    vDataRowD("ItemIsGSTInclusive") = itemD.ItemIsGSTInclusive
                    vDataRowD("ItemIsCapitalGoods") = itemD.ItemIsCapitalGoods
                    vDataRowD("ItemGSTPercent") = itemD.ItemGSTPercent
                    vDataRowD("ItemUnitPriceInput") = itemD.ItemUnitPriceInput
                    vDataRowD("ItemUnitPriceWithGST") = itemD.ItemUnitPriceWithGST
                    vDataRowD("ItemUnitPriceWithoutGST") = itemD.ItemUnitPriceWithoutGST
                    vDataRowD("ItemGrossTotalWithGST") = itemD.ItemGrossTotalWithGST
                    vDataRowD("ItemGrossTotalWithoutGST") = itemD.ItemGrossTotalWithoutGST
                    vDataRowD("ItemDiscountAmountWithGST") = itemD.ItemDiscountAmountWithGST
                    vDataRowD("ItemDiscountAmountWithoutGST") = itemD.ItemDiscountAmountWithoutGST
                    vDataRowD("ItemTotalPriceWithGST") = itemD.ItemTotalPriceWithGST
                    vDataRowD("ItemTotalPriceWithoutGST") = itemD.ItemTotalPriceWithoutGST
                    vDataRowD("ItemGSTAmount") = itemD.ItemGSTAmount
                    vDataRowD("ItemLocalGSTAmount") = itemD.ItemLocalGSTAmount
                    vDataRowD("ItemLocalGrossTotalWithGST") = itemD.ItemLocalGrossTotalWithGST
                    vDataRowD("ItemLocalGrossTotalWithoutGST") = itemD.ItemLocalGrossTotalWithoutGST
                    vDataRowD("ItemLocalDiscountAmountWithGST") = itemD.ItemLocalDiscountAmountWithGST
                    vDataRowD("ItemLocalDiscountAmountWithoutGST") = itemD.ItemLocalDiscountAmountWithoutGST
                    vDataRowD("ItemLocalTotalPriceWithGST") = itemD.ItemLocalTotalPriceWithGST
                    vDataRowD("ItemLocalTotalPriceWithoutGST") = itemD.ItemLocalTotalPriceWithoutGST
                    ' The account numbers, department and job on each item are copied directly and
                    ' not compared with the header's values.
                    vDataRowD("AccountNoItem") = itemD.AccountNoItem
                    vDataRowD("AccountNoGST") = itemD.AccountNoGST
                    vDataRowD("AcAccountDepartmentID") = itemD.AcAccountDepartmentID
                    vDataRowD("AcAccountJobID") = itemD.AcAccountJobID
                    vDataRowD("AcTariffID") = If(itemD.AcTariffID Is Nothing, DBNull.Value, itemD.AcTariffID)
                    vDataRowD("StockBarcode") = If(itemD.StockBarcode Is Nothing, DBNull.Value, itemD.StockBarcode)
                    vDataRowD("ItemRemark3") = If(itemD.ItemRemark3 Is Nothing, DBNull.Value, itemD.ItemRemark3)
                    ' The classification ID is optional and becomes NULL when absent. The
                    ' e-invoice description and amounts that follow are copied directly.
                    vDataRowD("AcEInvoiceItemClassificationID") = If(itemD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, itemD.AcEInvoiceItemClassificationID)
                    vDataRowD("EInvoiceItemDescription") = itemD.EInvoiceItemDescription
                    vDataRowD("EInvoiceItemUnitPrice") = itemD.EInvoiceItemUnitPrice
                    vDataRowD("AcEInvoiceItemTaxTypeID") = itemD.AcEInvoiceItemTaxTypeID
                    vDataRowD("EInvoiceItemTaxRate") = itemD.EInvoiceItemTaxRate
                    vDataRowD("EInvoiceItemTaxAmount") = itemD.EInvoiceItemTaxAmount
                    vDataRowD("EInvoiceItemTaxExemptionDetails") = If(itemD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, itemD.EInvoiceItemTaxExemptionDetails)
                    vDataRowD("EInvoiceItemAmountExemptedFromTax") = itemD.EInvoiceItemAmountExemptedFromTax
                    vDataRowD("EInvoiceItemSubTotal") = itemD.EInvoiceItemSubTotal
                    vDataRowD("EInvoiceItemTotalExcludingTax") = itemD.EInvoiceItemTotalExcludingTax
                    vDataRowD("EInvoiceItemQuantity") = itemD.EInvoiceItemQuantity
                    ' The measurement can be NULL, while the quantity just above is always written
                    ' as given.
                    vDataRowD("EInvoiceItemMeasurement") = If(itemD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, itemD.EInvoiceItemMeasurement)
                    vDataRowD("EInvoiceItemDiscountRate") = itemD.EInvoiceItemDiscountRate
                    vDataRowD("EInvoiceItemDiscountAmount") = itemD.EInvoiceItemDiscountAmount
                    vDataRowD("EInvoiceItemFeeChargeRate") = itemD.EInvoiceItemFeeChargeRate
                    vDataRowD("EInvoiceItemFeeChargeAmount") = itemD.EInvoiceItemFeeChargeAmount
                    vDataRowD("EInvoiceItemProductTariffCode") = If(itemD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, itemD.EInvoiceItemProductTariffCode)
                    ' This is the last optional item field. When the item has no origin country,
                    ' it stores NULL.
                    vDataRowD("AcEInvoiceItemOriginCountryID") = If(itemD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, itemD.AcEInvoiceItemOriginCountryID)

                    ' Adding the row marks it as Added, so the detail Update inserts it. Rows
                    ' built but never added would be skipped.
                    vDataTableD.Rows.Add(vDataRowD)
                Next

                ' Exactly one payment row is written per refund note, whatever the number of
                ' detail items.
                Dim vDataRowPay = vDataTablePay.NewRow()

                ' The payment row's values come only from paramMyAcCusRefundNotePay. No value is
                ' copied across from the header or the detail items.
                vDataRowPay("AcCusRefundNotePayID") = paramMyAcCusRefundNotePay.AcCusRefundNotePayID
                ' As with the items, the payment's AcCusRefundNoteMID comes from the payment
                ' entity and is not set from the header here.
                vDataRowPay("AcCusRefundNoteMID") = paramMyAcCusRefundNotePay.AcCusRefundNoteMID
                vDataRowPay("ItemNo") = paramMyAcCusRefundNotePay.ItemNo
                vDataRowPay("ItemDisplaySeq") = paramMyAcCusRefundNotePay.ItemDisplaySeq
                vDataRowPay("AcBillPaymentMethodID") = paramMyAcCusRefundNotePay.AcBillPaymentMethodID
                vDataRowPay("ItemReferenceNumber") = paramMyAcCusRefundNotePay.ItemReferenceNumber
                vDataRowPay("ItemRemark1") = paramMyAcCusRefundNotePay.ItemRemark1
                vDataRowPay("ItemRemark2") = paramMyAcCusRefundNotePay.ItemRemark2
                ' The bank charge and the payment amount are stored side by side. Nothing here
                ' computes one from the other.
                vDataRowPay("ItemBankCharge") = paramMyAcCusRefundNotePay.ItemBankCharge
                vDataRowPay("ItemPaymentAmount") = paramMyAcCusRefundNotePay.ItemPaymentAmount
                vDataRowPay("CreateBy") = paramMyAcCusRefundNotePay.CreateBy
                vDataRowPay("CreateDate") = paramMyAcCusRefundNotePay.CreateDate
                vDataRowPay("EditBy") = paramMyAcCusRefundNotePay.EditBy
                vDataRowPay("EditDate") = paramMyAcCusRefundNotePay.EditDate
                vDataRowPay("Stamp") = paramMyAcCusRefundNotePay.Stamp
                vDataRowPay("AcCompanyID") = paramMyAcCusRefundNotePay.AcCompanyID
                vDataRowPay("AcLocationID") = paramMyAcCusRefundNotePay.AcLocationID
                ' The payment and bank-charge account numbers are copied directly, without a
                ' Nothing check.
                vDataRowPay("AccountNoPayment") = paramMyAcCusRefundNotePay.AccountNoPayment
                vDataRowPay("AccountNoBankCharge") = paramMyAcCusRefundNotePay.AccountNoBankCharge
                vDataRowPay("AcAccountDepartmentID") = paramMyAcCusRefundNotePay.AcAccountDepartmentID
                vDataRowPay("AcAccountJobID") = paramMyAcCusRefundNotePay.AcAccountJobID
                vDataRowPay("IsPaymentVoid") = paramMyAcCusRefundNotePay.IsPaymentVoid
                ' Only the payment and void dates are null-checked. Every other payment field is
                ' written as given.
                If paramMyAcCusRefundNotePay.PaymentDate Is Nothing Then vDataRowPay("PaymentDate") = DBNull.Value Else vDataRowPay("PaymentDate") = paramMyAcCusRefundNotePay.PaymentDate
                ' The void date is mapped on its own. The code doesn't tie it to IsPaymentVoid, so
                ' the flag and the date are stored as given.
                If paramMyAcCusRefundNotePay.PaymentVoidDate Is Nothing Then vDataRowPay("PaymentVoidDate") = DBNull.Value Else vDataRowPay("PaymentVoidDate") = paramMyAcCusRefundNotePay.PaymentVoidDate
                vDataRowPay("MatchIsActive") = paramMyAcCusRefundNotePay.MatchIsActive
                ' The match fields on the payment row are written directly, unlike the detail
                ' rows, where MatchType and MatchDocumentNo get the DBNull mapping.
                vDataRowPay("MatchType") = paramMyAcCusRefundNotePay.MatchType
                vDataRowPay("MatchDocumentNo") = paramMyAcCusRefundNotePay.MatchDocumentNo
                vDataRowPay("MatchItemNo") = paramMyAcCusRefundNotePay.MatchItemNo
                vDataRowPay("ItemLocalPaymentAmount") = paramMyAcCusRefundNotePay.ItemLocalPaymentAmount
                ' The local and currency payment amounts are copied, not converted with the
                ' header's CurrencyRate.
                vDataRowPay("ItemCurrencyPaymentAmount") = paramMyAcCusRefundNotePay.ItemCurrencyPaymentAmount

                ' Adding the row marks it as Added, so the payment Update issues its single
                ' INSERT.
                vDataTablePay.Rows.Add(vDataRowPay)

                ' Inserts run in this order so the header row exists before detail and payment
                ' rows that carry its AcCusRefundNoteMID. All three share one transaction, so if a
                ' later call throws, nothing is committed and the method returns False.
                vMyDBConnection.Open()
                ' If anything throws before Commit, disposing the uncommitted SqlTransaction rolls
                ' it back. A failed detail insert therefore also undoes the header insert already
                ' sent.
                Using vTransaction As SqlTransaction = vMyDBConnection.BeginTransaction()
                    ' On a connection with a pending local transaction, a SqlCommand must have its
                    ' Transaction set or executing it throws. The builder runs this SELECT to read
                    ' the schema when GetInsertCommand is called next, so this assignment must
                    ' come first.
                    vSQLAdapterM.SelectCommand.Transaction = vTransaction
                    ' The detail SelectCommand is set for the same reason, before the detail
                    ' builder's GetInsertCommand runs.
                    vSQLAdapterD.SelectCommand.Transaction = vTransaction
                    ' The payment SelectCommand is set before the payment builder's
                    ' GetInsertCommand.
                    vSQLAdapterPay.SelectCommand.Transaction = vTransaction
                    ' Taking the generated INSERT explicitly and assigning it to the adapter makes
                    ' it a command object that can be given the transaction before Update runs.
                    vSQLAdapterM.InsertCommand = vSQLCmdBuilderM.GetInsertCommand()
                    ' Without this Transaction, the header insert would throw on the open
                    ' transactional connection and nothing would be saved.
                    vSQLAdapterM.InsertCommand.Transaction = vTransaction
                    ' The detail INSERT is built from the AcCusRefundNoteD schema and is given the
                    ' same transaction on the next line.
                    vSQLAdapterD.InsertCommand = vSQLCmdBuilderD.GetInsertCommand()
                    vSQLAdapterD.InsertCommand.Transaction = vTransaction
                    ' The payment INSERT is built last. By now all three adapters have
                    ' SelectCommand and InsertCommand tied to one transaction.
                    vSQLAdapterPay.InsertCommand = vSQLCmdBuilderPay.GetInsertCommand()
                    vSQLAdapterPay.InsertCommand.Transaction = vTransaction

                    ' Update sends an INSERT for each row in Added state, which here is the single
                    ' header row. The affected-row count it returns is not used.
                    vSQLAdapterM.Update(vDataTableM)
                    ' This sends one INSERT per detail row, or none for an empty list. A failure
                    ' on any item throws, and the header insert is rolled back.
                    vSQLAdapterD.Update(vDataTableD)
                    ' This sends the single payment INSERT. It runs last, after the header and
                    ' details are in place within the transaction.
                    vSQLAdapterPay.Update(vDataTablePay)
                    ' Only this call makes the three inserts permanent. If Commit itself throws,
                    ' control goes to the Catch and the method returns False.
                    vTransaction.Commit()
                End Using
            End Using
            ' Reached only when all three Update calls returned without throwing.
            DoSaveToDatabase = True
        Catch exp As Exception
            ' Only the message is kept. The exception type and stack trace are not passed back to
            ' the caller.
            paramError = exp.Message
            ' The result is set again on the failure path. The caller reads paramError for the
            ' reason.
            DoSaveToDatabase = False
        End Try

    End Function
End Class

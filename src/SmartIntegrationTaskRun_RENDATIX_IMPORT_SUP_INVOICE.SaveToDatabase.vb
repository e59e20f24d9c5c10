Imports System.Data.SqlClient
Imports ValbeRo.EldeNix.DynaMod.Models


Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_INVOICE
    Inherits SmartIntegrationTaskBase



    ''' <summary>
    ''' Inserts one supplier invoice header and all of its lines as new rows, never updating
    ''' existing ones. It returns True only when both updates finish without an exception. On any
    ''' exception it returns False and puts the exception message in paramError; on success
    ''' paramError is left as the caller passed it. IDs, stamps and totals are written exactly as
    ''' they arrive in the objects; nothing is calculated here.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupInvoiceM As AcSupInvoiceM,
                                      ByRef paramMyAcSupInvoiceD As List(Of AcSupInvoiceD),
                                      ByRef paramError As String, ByRef paramAcSupInvoiceMFromExcel As DataTable) As Boolean

        ' MyReturn starts False and becomes True at one point only, after both updates and the
        ' commit have finished. So every path that ends in the Catch returns False, including a
        ' failure while the rows are still being built in memory.
        Dim MyReturn As Boolean = False



        ' The Try covers the whole body: building the adapters, filling the empty tables, copying
        ' every property, opening the connection, and running both updates and the commit. Any
        ' failure at any of these steps ends in the same Catch with the same result, whether or
        ' not the database was reached.
        Try
            ' The filter is always false, so Fill returns no rows and loads only the table's
            ' column names and types. The new rows below get the database's layout without reading
            ' any existing invoice.
            Dim my_sql_import_m As String = "SELECT * FROM AcSupInvoiceM WHERE 1 = 2"
            ' As with the header select, this text alone sets the shape of the detail table. A new
            ' column in AcSupInvoiceD appears in MyTableD on its own, but stays unset in each new
            ' row unless an assignment for it is added in the line loop below.
            Dim my_sql_import_d As String = "SELECT * FROM AcSupInvoiceD WHERE 1 = 2"

            ' Fill opens the connection itself when it is closed and closes it again when it
            ' finishes. It is opened before the two Update calls so that both run in one
            ' transaction. The Using block disposes it even when an exception leaves the block
            ' early.
            Using MyConnection As New SqlConnection(myDBConnection.DBConnectionString)
                ' Both adapters share MyConnection. Each Fill below opens and closes it
                ' separately. The explicit Open further down then keeps it open through both
                ' updates until the Using block ends.
                Dim daAcSupInvoiceM As New SqlDataAdapter(my_sql_import_m, MyConnection)
                ' This adapter's select command is the one later given the transaction. The
                ' command builder copies the connection, transaction and timeout from it into the
                ' INSERT it creates for the detail rows.
                Dim daAcSupInvoiceD As New SqlDataAdapter(my_sql_import_d, MyConnection)

                ' The command builder derives this adapter's INSERT from the select text above.
                ' Without it, Update would throw on the added rows because the adapter has no
                ' insert command.
                Dim cmM As SqlCommandBuilder = New SqlCommandBuilder(daAcSupInvoiceM)
                ' Each builder serves only its own adapter. It creates its INSERT lazily, during
                ' Update, by first reading the table's schema through the adapter's select
                ' command. That is why the select commands must be enlisted in the transaction
                ' before Update runs.
                Dim cmD As SqlCommandBuilder = New SqlCommandBuilder(daAcSupInvoiceD)

                ' These table names are local labels. The database table actually written is the
                ' one named in each adapter's select text.
                Dim MyTableM As New DataTable("AcSupInvoiceM")
                ' No DataRelation links the two tables, so nothing in memory ties a line's
                ' AcSupInvoiceMID to the header row. The link rests entirely on the values the
                ' caller put into each record.
                Dim MyTableD As New DataTable("AcSupInvoiceD")


                ' Both tables start empty after Fill. The later Update calls therefore only ever
                ' see the rows added in this method.
                daAcSupInvoiceM.Fill(MyTableM)
                ' Fill runs the select against the database. A wrong table name or a refused
                ' connection therefore throws here, before any row is built, and the method
                ' returns False with that message.
                daAcSupInvoiceD.Fill(MyTableD)


                ' MyRow holds the single header row. Each call inserts exactly one header,
                ' whatever the number of lines.
                Dim MyRow As DataRow
                ' NewRow builds a row with the filled columns but does not attach it to the table.
                ' It is not saved until it is added to the table's rows below.
                MyRow = MyTableM.NewRow
                ' Every name used below must match a column returned by the select. An unknown
                ' name, or a value that can't convert to the column's type, throws at the
                ' assignment. At that point nothing has been sent to the database yet, so the save
                ' fails with no rows written.
                MyRow("AcSupInvoiceMID") = paramMyAcSupInvoiceM.AcSupInvoiceMID
                ' Supplier and location IDs are copied as given. No lookup is made here to confirm
                ' that the supplier or location exists.
                MyRow("AcSupplierID") = paramMyAcSupInvoiceM.AcSupplierID
                MyRow("AcLocationID") = paramMyAcSupInvoiceM.AcLocationID
                ' DocumentDate is assigned without the Nothing-to-DBNull mapping used for the
                ' optional dates further down, so this method relies on it holding a value.
                MyRow("DocumentDate") = paramMyAcSupInvoiceM.DocumentDate
                ' A missing or empty term is saved as "CASH". Any other value is kept exactly as
                ' given, including one made only of spaces, because IsNullOrEmpty does not trim.
                MyRow("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupInvoiceM.AcTermID), "CASH", paramMyAcSupInvoiceM.AcTermID)
                ' Supplier DO and invoice numbers are copied without trimming. No search is made
                ' for an earlier header with the same supplier invoice number, so saving the same
                ' invoice twice reaches the database as two inserts.
                MyRow("SupplierDONumber") = paramMyAcSupInvoiceM.SupplierDONumber
                MyRow("SupplierInvoiceNumber") = paramMyAcSupInvoiceM.SupplierInvoiceNumber
                ' Gross, discount, tax and total are written as given and are not checked against
                ' each other or against the lines. For example, a header with gross 100.00,
                ' discount 10.00 and tax 9.00 is stored with whatever DocumentItemTotalPrice the
                ' object carries, 99.00 or any other figure.
                MyRow("DocumentItemGrossTotal") = paramMyAcSupInvoiceM.DocumentItemGrossTotal
                MyRow("DocumentItemDiscountTotal") = paramMyAcSupInvoiceM.DocumentItemDiscountTotal
                MyRow("DocumentItemTaxTotal") = paramMyAcSupInvoiceM.DocumentItemTaxTotal
                MyRow("DocumentItemTotalPrice") = paramMyAcSupInvoiceM.DocumentItemTotalPrice
                ' The document-level discount type is assigned directly. The line-level
                ' ItemDiscountType below, by contrast, is mapped from Nothing to DBNull.
                MyRow("DocumentDiscountType") = paramMyAcSupInvoiceM.DocumentDiscountType
                MyRow("DocumentDiscountAmount") = paramMyAcSupInvoiceM.DocumentDiscountAmount
                MyRow("DocumentNetAmount") = paramMyAcSupInvoiceM.DocumentNetAmount
                MyRow("DocumentCentBalance") = paramMyAcSupInvoiceM.DocumentCentBalance
                MyRow("DocumentFinalAmount") = paramMyAcSupInvoiceM.DocumentFinalAmount
                MyRow("AcCurrencyID") = paramMyAcSupInvoiceM.AcCurrencyID
                ' The local-currency amounts that follow are not derived from this rate here. With
                ' a rate of 4.5 and a DocumentNetAmount of 200, DocumentLocalNetAmount is stored
                ' as the object holds it, not forced to 900.
                MyRow("CurrencyRate") = paramMyAcSupInvoiceM.CurrencyRate
                MyRow("DocumentLocalItemTaxTotal") = paramMyAcSupInvoiceM.DocumentLocalItemTaxTotal
                MyRow("DocumentLocalItemTotalPrice") = paramMyAcSupInvoiceM.DocumentLocalItemTotalPrice
                MyRow("DocumentLocalDiscountAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmount
                MyRow("DocumentLocalNetAmount") = paramMyAcSupInvoiceM.DocumentLocalNetAmount
                MyRow("DocumentLocalCentBalance") = paramMyAcSupInvoiceM.DocumentLocalCentBalance
                MyRow("DocumentLocalFinalAmount") = paramMyAcSupInvoiceM.DocumentLocalFinalAmount
                ' Reference, remark and note strings go in unchanged. A table filled this way
                ' carries no column length limits, so an over-long value is not caught in memory
                ' and first fails when the insert runs.
                MyRow("RefDocumentNo") = paramMyAcSupInvoiceM.RefDocumentNo
                MyRow("DocumentRemark") = paramMyAcSupInvoiceM.DocumentRemark
                MyRow("ExtraRemark1") = paramMyAcSupInvoiceM.ExtraRemark1
                MyRow("ExtraRemark2") = paramMyAcSupInvoiceM.ExtraRemark2
                MyRow("ExtraRemark3") = paramMyAcSupInvoiceM.ExtraRemark3
                MyRow("ExtraRemark4") = paramMyAcSupInvoiceM.ExtraRemark4
                MyRow("DocumentNote") = paramMyAcSupInvoiceM.DocumentNote
                ' IsCancel comes straight from the object, so the new invoice is stored cancelled
                ' or not exactly as the caller set it.
                MyRow("IsCancel") = paramMyAcSupInvoiceM.IsCancel
                ' CreateBy, CreateDate, EditBy, EditDate and Stamp are audit values the caller
                ' fills in. This method adds no current time or user of its own.
                MyRow("CreateBy") = paramMyAcSupInvoiceM.CreateBy
                MyRow("CreateDate") = paramMyAcSupInvoiceM.CreateDate
                MyRow("EditBy") = paramMyAcSupInvoiceM.EditBy
                MyRow("EditDate") = paramMyAcSupInvoiceM.EditDate
                MyRow("Stamp") = paramMyAcSupInvoiceM.Stamp
                MyRow("DocumentIsGSTSelfBilled") = paramMyAcSupInvoiceM.DocumentIsGSTSelfBilled
                MyRow("DocumentGSTSelfBilledApprovalNumber") = paramMyAcSupInvoiceM.DocumentGSTSelfBilledApprovalNumber
                MyRow("ImportDeclarationNumber") = paramMyAcSupInvoiceM.ImportDeclarationNumber
                ' The header's AcCompanyID and each line's AcCompanyID are copied separately, so
                ' nothing here makes them equal.
                MyRow("AcCompanyID") = paramMyAcSupInvoiceM.AcCompanyID
                MyRow("IsEnableGST") = paramMyAcSupInvoiceM.IsEnableGST
                MyRow("DocumentItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithGST
                MyRow("DocumentItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithoutGST
                MyRow("DocumentItemDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithGST
                MyRow("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST
                MyRow("DocumentItemTotalPriceWithGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithGST
                MyRow("DocumentItemTotalPriceWithoutGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithoutGST
                MyRow("DocumentItemGSTAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAmount
                MyRow("DocumentItemLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAmount
                MyRow("DocumentLocalItemGrossTotal") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotal
                MyRow("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST
                MyRow("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                MyRow("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST
                MyRow("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                ' The header's account numbers, department and job IDs are independent of the
                ' columns of the same names on each line. Both sets are written as supplied.
                MyRow("AccountNoTrade") = paramMyAcSupInvoiceM.AccountNoTrade
                MyRow("AcAccountDepartmentID") = paramMyAcSupInvoiceM.AcAccountDepartmentID
                MyRow("AcAccountJobID") = paramMyAcSupInvoiceM.AcAccountJobID
                MyRow("AccountNoDiscount") = paramMyAcSupInvoiceM.AccountNoDiscount
                MyRow("AccountNoTax") = paramMyAcSupInvoiceM.AccountNoTax
                MyRow("DocumentItemGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount
                MyRow("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount
                MyRow("DocumentItemGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemGSTSystemAmount
                MyRow("DocumentItemLocalGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTSystemAmount
                ' The document-discount tax ID, inclusive flag, percent and amounts are stored
                ' side by side. No amount is recomputed from the percent here.
                MyRow("AcTaxIDDocumentDiscount") = paramMyAcSupInvoiceM.AcTaxIDDocumentDiscount
                MyRow("DocumentDiscountIsGSTInclusive") = paramMyAcSupInvoiceM.DocumentDiscountIsGSTInclusive
                MyRow("DocumentDiscountGSTPercent") = paramMyAcSupInvoiceM.DocumentDiscountGSTPercent
                MyRow("DocumentDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentDiscountGSTAmount
                MyRow("DocumentLocalDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountGSTAmount
                MyRow("DocumentDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithGST
                MyRow("DocumentDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithoutGST
                MyRow("DocumentLocalDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithGST
                MyRow("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST
                MyRow("DocumentTotalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalGSTAmount
                MyRow("DocumentTotalLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalLocalGSTAmount
                MyRow("AccountNoGSTForDiscount") = paramMyAcSupInvoiceM.AccountNoGSTForDiscount
                MyRow("IsDeferredGST") = paramMyAcSupInvoiceM.IsDeferredGST
                ' GSTDocumentDate is written without the Nothing check applied to the e-invoice
                ' eligibility dates below.
                MyRow("GSTDocumentDate") = paramMyAcSupInvoiceM.GSTDocumentDate
                MyRow("AcPurchaseGroupMID") = paramMyAcSupInvoiceM.AcPurchaseGroupMID
                MyRow("DocumentItemGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C
                MyRow("DocumentItemLocalGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C
                MyRow("SSTExemptionCertNumber") = paramMyAcSupInvoiceM.SSTExemptionCertNumber
                MyRow("IsEnableSVT") = paramMyAcSupInvoiceM.IsEnableSVT
                MyRow("IsEnableSLT") = paramMyAcSupInvoiceM.IsEnableSLT
                ' The e-invoice enable flag and the three status IDs after it are copied
                ' unchanged. This method sets no status of its own and does not advance one.
                MyRow("IsEnableEInvoiceMYS") = paramMyAcSupInvoiceM.IsEnableEInvoiceMYS
                MyRow("AcEInvoiceDocumentFlowID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentFlowID
                MyRow("AcEInvoiceDocumentStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentStatusID
                MyRow("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentOverallStatusID
                ' A DataRow takes DBNull.Value, not Nothing, as its null. Each date that may be
                ' absent is therefore mapped here and stored as NULL rather than passed through as
                ' Nothing. Any property added later that can be Nothing needs the same mapping.
                MyRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = If(paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom)
                ' The From and To of each date window are mapped independently. A To earlier than
                ' its From is not rejected here, and one end can be NULL while the other holds a
                ' date.
                MyRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = If(paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo)
                MyRow("ConsolidatedEInvoiceScheduledSubmitDate") = If(paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate)
                MyRow("EInvoiceEligibleSubmitDateFrom") = If(paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom)
                MyRow("EInvoiceEligibleSubmitDateTo") = If(paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo)
                MyRow("EInvoiceEligibleScheduledSubmitDate") = If(paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate)
                MyRow("EInvoiceEligibleRequestRejectDateFrom") = If(paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom)
                MyRow("EInvoiceEligibleRequestRejectDateTo") = If(paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo)
                MyRow("EInvoiceEligibleCancelDateFrom") = If(paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom)
                MyRow("EInvoiceEligibleCancelDateTo") = If(paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo)
                ' The consolidated flag and the consolidated document number are stored as given.
                ' Their agreement is not checked.
                MyRow("IsConsolidatedEInvoice") = paramMyAcSupInvoiceM.IsConsolidatedEInvoice
                MyRow("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber_Consolidated
                MyRow("EInvoiceRegName_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegName_Supplier
                MyRow("EInvoiceRegName_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegName_Buyer
                MyRow("EInvoiceRegTIN_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegTIN_Supplier
                MyRow("EInvoiceRegNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegNumber_Supplier
                ' The IsMalaysian flag and RegType sit beside separate NRIC, passport, BRN and
                ' army number columns. All are copied, and no check is made that the filled number
                ' matches the chosen type.
                MyRow("EInvoiceSupplierIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceSupplierIsMalaysian
                MyRow("EInvoiceSupplierRegType") = paramMyAcSupInvoiceM.EInvoiceSupplierRegType
                MyRow("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC
                MyRow("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                MyRow("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN
                MyRow("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY
                MyRow("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier
                MyRow("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                MyRow("EInvoiceRegEmail_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegEmail_Supplier
                MyRow("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                MyRow("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                MyRow("EInvoiceRegTIN_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegTIN_Buyer
                MyRow("EInvoiceRegNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegNumber_Buyer
                MyRow("EInvoiceBuyerIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceBuyerIsMalaysian
                MyRow("EInvoiceBuyerRegType") = paramMyAcSupInvoiceM.EInvoiceBuyerRegType
                MyRow("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_NRIC
                MyRow("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                MyRow("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_BRN
                MyRow("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_ARMY
                MyRow("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer
                MyRow("EInvoiceRegEmail_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegEmail_Buyer
                ' Supplier and buyer address lines, postal zone, city, state and country IDs are
                ' copied column for column, with no formatting or validation.
                MyRow("EInvoiceAddressLine0_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine0_Supplier
                MyRow("EInvoiceAddressLine1_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine1_Supplier
                MyRow("EInvoiceAddressLine2_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine2_Supplier
                MyRow("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressPostalZone_Supplier
                MyRow("EInvoiceAddressCityName_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressCityName_Supplier
                MyRow("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_Supplier
                MyRow("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_Supplier
                MyRow("EInvoiceAddressLine0_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine0_Buyer
                MyRow("EInvoiceAddressLine1_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine1_Buyer
                MyRow("EInvoiceAddressLine2_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine2_Buyer
                MyRow("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressPostalZone_Buyer
                MyRow("EInvoiceAddressCityName_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressCityName_Buyer
                MyRow("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_Buyer
                MyRow("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_Buyer
                MyRow("EInvoiceRegContactNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegContactNumber_Supplier
                MyRow("EInvoiceRegContactNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegContactNumber_Buyer
                ' Version, document type ID and e-invoice document number are copied as the caller
                ' prepared them. No number is generated here.
                MyRow("EInvoiceVersion") = paramMyAcSupInvoiceM.EInvoiceVersion
                MyRow("AcEInvoiceDocumentTypeID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentTypeID
                MyRow("EInvoiceDocumentNumber") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber
                MyRow("EInvoiceValidationUUID_Original") = paramMyAcSupInvoiceM.EInvoiceValidationUUID_Original
                MyRow("EInvoiceCancelReason") = paramMyAcSupInvoiceM.EInvoiceCancelReason
                ' EInvoiceDate and EInvoiceDateTime are assigned without the Nothing check used
                ' for the other optional dates around them.
                MyRow("EInvoiceDate") = paramMyAcSupInvoiceM.EInvoiceDate
                MyRow("EInvoiceDateTime") = paramMyAcSupInvoiceM.EInvoiceDateTime
                MyRow("EInvoiceIssuerDigitalSignature") = paramMyAcSupInvoiceM.EInvoiceIssuerDigitalSignature
                MyRow("AcEInvoiceCurrencyID") = paramMyAcSupInvoiceM.AcEInvoiceCurrencyID
                MyRow("EInvoiceCurrencyRate") = paramMyAcSupInvoiceM.EInvoiceCurrencyRate
                MyRow("AcEInvoiceBillingFrequencyID") = paramMyAcSupInvoiceM.AcEInvoiceBillingFrequencyID
                ' Billing start and end go through the DBNull mapping, so an open period can store
                ' NULL at either end. No order between the two is checked.
                MyRow("EInvoiceBillingPeriodStartDate") = If(paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate)
                MyRow("EInvoiceBillingPeriodEndDate") = If(paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate)
                MyRow("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupInvoiceM.AcEInvoiceItemTaxTypeID_Document
                ' Per-tax-type amounts and exemption details are document-level copies. They are
                ' not summed from the lines' EInvoiceItemTaxAmount values.
                MyRow("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                MyRow("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                MyRow("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails
                MyRow("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals are copied independently of the Document totals above. For
                ' example, EInvoiceTotalIncludingTax is not checked to equal
                ' EInvoiceTotalExcludingTax plus EInvoiceTotalTaxAmount.
                MyRow("EInvoiceTotalExcludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalExcludingTax
                MyRow("EInvoiceTotalIncludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalIncludingTax
                MyRow("EInvoiceTotalNetAmount") = paramMyAcSupInvoiceM.EInvoiceTotalNetAmount
                MyRow("EInvoiceTotalDiscountValue") = paramMyAcSupInvoiceM.EInvoiceTotalDiscountValue
                MyRow("EInvoiceTotalFeeChargeAmount") = paramMyAcSupInvoiceM.EInvoiceTotalFeeChargeAmount
                MyRow("EInvoiceTotalTaxAmount") = paramMyAcSupInvoiceM.EInvoiceTotalTaxAmount
                MyRow("EInvoiceTotalPayableAmount") = paramMyAcSupInvoiceM.EInvoiceTotalPayableAmount
                MyRow("EInvoiceRoundingAmount") = paramMyAcSupInvoiceM.EInvoiceRoundingAmount
                MyRow("AcEInvoicePaymentModeID") = paramMyAcSupInvoiceM.AcEInvoicePaymentModeID
                MyRow("EInvoiceSupplierBankAccountNumber") = paramMyAcSupInvoiceM.EInvoiceSupplierBankAccountNumber
                MyRow("EInvoicePaymentTerms") = paramMyAcSupInvoiceM.EInvoicePaymentTerms
                MyRow("EInvoicePrePaymentAmount") = paramMyAcSupInvoiceM.EInvoicePrePaymentAmount
                ' The prepayment amount is stored as given. Its date and date-time are mapped to
                ' NULL when absent, and the reference numbers are stored unchanged.
                MyRow("EInvoicePrePaymentDate") = If(paramMyAcSupInvoiceM.EInvoicePrePaymentDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoicePrePaymentDate)
                MyRow("EInvoicePrePaymentDateTime") = If(paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime)
                MyRow("EInvoicePrePaymentReferenceNumber") = paramMyAcSupInvoiceM.EInvoicePrePaymentReferenceNumber
                MyRow("EInvoiceBillReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceBillReferenceNumber
                ' The two shipping flags are stored as given. The recipient columns that follow
                ' are copied whatever the flags hold.
                MyRow("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupInvoiceM.EInvoiceIsShippingRecipientApplicable
                MyRow("EInvoiceIsBillingSameAsShipping") = paramMyAcSupInvoiceM.EInvoiceIsBillingSameAsShipping
                MyRow("EInvoiceShippingRecipientName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientName
                MyRow("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine0
                MyRow("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine1
                MyRow("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine2
                MyRow("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                MyRow("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressCityName
                MyRow("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                MyRow("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                MyRow("EInvoiceShippingRecipientTIN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientTIN
                MyRow("EInvoiceShippingRecipientRegNumber") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber
                MyRow("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientIsMalaysian
                MyRow("EInvoiceShippingRecipientRegType") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegType
                MyRow("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                MyRow("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                MyRow("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                MyRow("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                ' Customs, incoterms, trade-agreement and exporter fields are plain copies. The
                ' additional discount, fee and other-charges amounts after them are not folded
                ' into any total here.
                MyRow("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormReferenceNumber
                MyRow("EInvoiceIncoterms") = paramMyAcSupInvoiceM.EInvoiceIncoterms
                MyRow("EInvoiceFreeTradeAgreement") = paramMyAcSupInvoiceM.EInvoiceFreeTradeAgreement
                MyRow("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                MyRow("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                MyRow("EInvoiceAdditionalDiscountAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalDiscountAmount
                MyRow("EInvoiceAdditionalFeeAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalFeeAmount
                MyRow("EInvoiceOtherChargesIsEnabled") = paramMyAcSupInvoiceM.EInvoiceOtherChargesIsEnabled
                MyRow("EInvoiceOtherChargesAmount") = paramMyAcSupInvoiceM.EInvoiceOtherChargesAmount
                MyRow("EInvoiceOtherChargesReason") = paramMyAcSupInvoiceM.EInvoiceOtherChargesReason
                ' Submission and validation UUIDs and the validation link are stored as the object
                ' carries them, so a freshly imported invoice holds whatever the caller set.
                MyRow("EInvoiceSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionUUID
                MyRow("EInvoiceValidationUUID") = paramMyAcSupInvoiceM.EInvoiceValidationUUID
                MyRow("EInvoiceValidationDateTime") = If(paramMyAcSupInvoiceM.EInvoiceValidationDateTime Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceValidationDateTime)
                MyRow("EInvoiceValidationDate") = If(paramMyAcSupInvoiceM.EInvoiceValidationDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceValidationDate)
                MyRow("EInvoiceValidationLink") = paramMyAcSupInvoiceM.EInvoiceValidationLink
                MyRow("EInvoiceSubmissionDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentUUID
                MyRow("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                ' The rejected flag and its error code, message, target and details are written as
                ' one group, taken straight from the object.
                MyRow("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentIsRejected
                MyRow("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                MyRow("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                MyRow("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                MyRow("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                ' Request and response dates are mapped to NULL when absent. The request and
                ' response bodies are stored whole, without any size check in memory.
                MyRow("EInvoiceSubmissionRequestDate") = If(paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate)
                MyRow("EInvoiceSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBy
                MyRow("EInvoiceSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBody
                MyRow("EInvoiceSubmissionResponseDate") = If(paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate)
                MyRow("EInvoiceSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBy
                MyRow("EInvoiceSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBody
                MyRow("EInvoiceSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseIsError
                ' The HTTP status code is stored as given. No value is treated specially here.
                MyRow("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                MyRow("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorCode
                MyRow("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorMessage
                MyRow("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorTarget
                MyRow("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorDetails
                ' The GetSubmission group follows the same pattern: its dates go through the
                ' DBNull mapping, and the by, body, error and status columns are copied directly.
                MyRow("EInvoiceGetSubmissionRequestDate") = If(paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate)
                MyRow("EInvoiceGetSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBy
                MyRow("EInvoiceGetSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBody
                MyRow("EInvoiceGetSubmissionResponseDate") = If(paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate)
                MyRow("EInvoiceGetSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBy
                MyRow("EInvoiceGetSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBody
                MyRow("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseIsError
                MyRow("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                MyRow("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                MyRow("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                MyRow("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                MyRow("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                MyRow("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                ' DocumentCount is copied and is not compared with the number of lines saved
                ' below.
                MyRow("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                MyRow("EInvoiceGetSubmissionOutputDateTimeReceived") = If(paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived)
                MyRow("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                MyRow("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                MyRow("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                MyRow("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                MyRow("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                MyRow("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                MyRow("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                MyRow("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                MyRow("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                MyRow("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                MyRow("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                ' The issued, received and validated date-times each go through the DBNull
                ' mapping, so any of them may be stored as NULL on its own.
                MyRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = If(paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued)
                MyRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = If(paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived)
                MyRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = If(paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated)
                MyRow("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                MyRow("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                MyRow("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                MyRow("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                MyRow("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                MyRow("EInvoiceGetSubmissionOutputCancelDateTime") = If(paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime)
                MyRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = If(paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime)
                MyRow("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                MyRow("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                ' The cancel request and response fields mirror the submission group. Their dates
                ' are mapped to NULL when absent and every other column is copied.
                MyRow("EInvoiceCancelRequestDate") = If(paramMyAcSupInvoiceM.EInvoiceCancelRequestDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceCancelRequestDate)
                MyRow("EInvoiceCancelRequestBy") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBy
                MyRow("EInvoiceCancelRequestBody") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBody
                MyRow("EInvoiceCancelResponseDate") = If(paramMyAcSupInvoiceM.EInvoiceCancelResponseDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceCancelResponseDate)
                MyRow("EInvoiceCancelResponseBy") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBy
                MyRow("EInvoiceCancelResponseBody") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBody
                MyRow("EInvoiceCancelResponseIsError") = paramMyAcSupInvoiceM.EInvoiceCancelResponseIsError
                MyRow("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                MyRow("EInvoiceCancelResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorCode
                MyRow("EInvoiceCancelResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorMessage
                MyRow("EInvoiceCancelResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorTarget
                MyRow("EInvoiceCancelResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorDetails
                ' Process stamp, name, by and log are copied. Start and end dates become NULL when
                ' absent, and their order is not checked.
                MyRow("EInvoiceProcessStamp") = paramMyAcSupInvoiceM.EInvoiceProcessStamp
                MyRow("EInvoiceProcessName") = paramMyAcSupInvoiceM.EInvoiceProcessName
                MyRow("EInvoiceProcessBy") = paramMyAcSupInvoiceM.EInvoiceProcessBy
                MyRow("EInvoiceProcessStartDate") = If(paramMyAcSupInvoiceM.EInvoiceProcessStartDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceProcessStartDate)
                MyRow("EInvoiceProcessEndDate") = If(paramMyAcSupInvoiceM.EInvoiceProcessEndDate Is Nothing, DBNull.Value, paramMyAcSupInvoiceM.EInvoiceProcessEndDate)
                MyRow("EInvoiceProcessLog") = paramMyAcSupInvoiceM.EInvoiceProcessLog
                MyRow("EInvoiceSEPSelfServiceUrl") = paramMyAcSupInvoiceM.EInvoiceSEPSelfServiceUrl
                ' The header match type, document number and reference are copied without a
                ' Nothing check, unlike the line-level MatchType and MatchDocumentNo.
                MyRow("EInvoiceMatchType") = paramMyAcSupInvoiceM.EInvoiceMatchType
                MyRow("EInvoiceMatchDocumentNo") = paramMyAcSupInvoiceM.EInvoiceMatchDocumentNo
                MyRow("EInvoiceMatchReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceMatchReferenceNumber
                ' The advance cost amounts and method are the last header columns set. Any column
                ' not assigned above stays unset in the new row.
                MyRow("DocumentItemAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemAdvanceCostAmount
                MyRow("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount
                MyRow("AdvanceCostCalculationMethod") = paramMyAcSupInvoiceM.AdvanceCostCalculationMethod

                ' Adding the row marks it as Added, and that state is what makes Update send an
                ' INSERT for it. A row that is built but never added is silently skipped.
                MyTableM.Rows.Add(MyRow)

                ' An empty list writes the header alone. The detail Update then finds no added
                ' rows and sends nothing.
                For Each MyRecord In paramMyAcSupInvoiceD
                    ' MyRowD is declared inside the loop, so each line gets a fresh row. Adding
                    ' the same row object twice would throw, because it would already belong to
                    ' MyTableD.
                    Dim MyRowD As DataRow
                    ' Rows come from MyTableD, so they carry the detail table's filled columns,
                    ' not the header's.
                    MyRowD = MyTableD.NewRow
                    ' Each line must already carry its own ID and the header's AcSupInvoiceMID.
                    ' Both are taken from the record as they are and are not copied from the
                    ' header row.
                    MyRowD("AcSupInvoiceDID") = MyRecord.AcSupInvoiceDID
                    MyRowD("AcSupInvoiceMID") = MyRecord.AcSupInvoiceMID
                    ' ItemNo and ItemDisplaySeq are not assigned here. The filled table has no
                    ' primary key, so two lines with the same ItemNo or AcSupInvoiceDID are both
                    ' accepted in memory and reach the database as separate inserts.
                    MyRowD("ItemNo") = MyRecord.ItemNo
                    MyRowD("ItemDisplaySeq") = MyRecord.ItemDisplaySeq
                    MyRowD("AcCompanyID") = MyRecord.AcCompanyID
                    MyRowD("AcStockID") = MyRecord.AcStockID
                    MyRowD("AcStockUOMID") = MyRecord.AcStockUOMID
                    ' Unit price, quantity and gross total are copied without recalculation. A
                    ' line with price 2.50 and quantity 4 is saved with its own ItemGrossTotal,
                    ' whether 10.00 or anything else.
                    MyRowD("ItemUnitPrice") = MyRecord.ItemUnitPrice
                    MyRowD("ItemQuantity") = MyRecord.ItemQuantity
                    MyRowD("ItemGrossTotal") = MyRecord.ItemGrossTotal
                    ' Same Nothing-to-DBNull rule as the header. These line fields may be absent
                    ' and are then stored as NULL.
                    MyRowD("ItemDiscountType") = If(MyRecord.ItemDiscountType Is Nothing, DBNull.Value, MyRecord.ItemDiscountType)
                    ' Discount, tax input, tax and total amounts are stored as the record holds
                    ' them, with no check that they add up.
                    MyRowD("ItemDiscountAmount") = MyRecord.ItemDiscountAmount
                    MyRowD("ItemTaxInput") = MyRecord.ItemTaxInput
                    MyRowD("ItemTaxAmount") = MyRecord.ItemTaxAmount
                    MyRowD("ItemTotalPrice") = MyRecord.ItemTotalPrice
                    ' Each line carries its own ItemCurrencyRate, copied independently of the
                    ' header's CurrencyRate. The local amounts after it are also copied, not
                    ' derived.
                    MyRowD("ItemCurrencyRate") = MyRecord.ItemCurrencyRate
                    MyRowD("ItemLocalGrossTotal") = MyRecord.ItemLocalGrossTotal
                    MyRowD("ItemLocalDiscountAmount") = MyRecord.ItemLocalDiscountAmount
                    MyRowD("ItemLocalTaxAmount") = MyRecord.ItemLocalTaxAmount
                    MyRowD("ItemLocalTotalPrice") = MyRecord.ItemLocalTotalPrice
                    MyRowD("ItemRemark1") = If(MyRecord.ItemRemark1 Is Nothing, DBNull.Value, MyRecord.ItemRemark1)
                    MyRowD("ItemRemark2") = If(MyRecord.ItemRemark2 Is Nothing, DBNull.Value, MyRecord.ItemRemark2)
                    ' MatchIsActive and MatchItemNo are assigned directly, while MatchType and
                    ' MatchDocumentNo are mapped from Nothing to DBNull.
                    MyRowD("MatchIsActive") = MyRecord.MatchIsActive
                    MyRowD("MatchType") = If(MyRecord.MatchType Is Nothing, DBNull.Value, MyRecord.MatchType)
                    MyRowD("MatchDocumentNo") = If(MyRecord.MatchDocumentNo Is Nothing, DBNull.Value, MyRecord.MatchDocumentNo)
                    MyRowD("MatchItemNo") = MyRecord.MatchItemNo
                    ' SupplierSKU is assigned without a Nothing check, unlike the remarks and
                    ' match fields around it.
                    MyRowD("SupplierSKU") = MyRecord.SupplierSKU
                    MyRowD("CreateBy") = If(MyRecord.CreateBy Is Nothing, DBNull.Value, MyRecord.CreateBy)
                    ' The cast gives both branches the type Object. That lets If() return either
                    ' DBNull.Value or the boxed date, with no conversion between them.
                    MyRowD("CreateDate") = If(MyRecord.CreateDate Is Nothing, DBNull.Value, DirectCast(MyRecord.CreateDate, Object))
                    MyRowD("EditBy") = If(MyRecord.EditBy Is Nothing, DBNull.Value, MyRecord.EditBy)
                    MyRowD("EditDate") = If(MyRecord.EditDate Is Nothing, DBNull.Value, DirectCast(MyRecord.EditDate, Object))
                    ' Stamp and AcLocationID are copied per line and are independent of the
                    ' header's values of the same names.
                    MyRowD("Stamp") = MyRecord.Stamp
                    MyRowD("AcLocationID") = MyRecord.AcLocationID
                    ' AcTaxID becomes NULL when absent. AcTaxID_SRCA_C further down is assigned
                    ' directly, without that mapping.
                    MyRowD("AcTaxID") = If(MyRecord.AcTaxID Is Nothing, DBNull.Value, MyRecord.AcTaxID)
                    MyRowD("ItemIsGSTInclusive") = MyRecord.ItemIsGSTInclusive
                    MyRowD("ItemIsCapitalGoods") = MyRecord.ItemIsCapitalGoods
                    ' The GST percent, unit prices and totals with and without GST are stored as
                    ' the record holds them. None is recomputed from ItemGSTPercent.
                    MyRowD("ItemGSTPercent") = MyRecord.ItemGSTPercent
                    MyRowD("ItemUnitPriceInput") = MyRecord.ItemUnitPriceInput
                    MyRowD("ItemUnitPriceWithGST") = MyRecord.ItemUnitPriceWithGST
                    MyRowD("ItemUnitPriceWithoutGST") = MyRecord.ItemUnitPriceWithoutGST
                    MyRowD("ItemGrossTotalWithGST") = MyRecord.ItemGrossTotalWithGST
                    MyRowD("ItemGrossTotalWithoutGST") = MyRecord.ItemGrossTotalWithoutGST
                    MyRowD("ItemDiscountAmountWithGST") = MyRecord.ItemDiscountAmountWithGST
                    MyRowD("ItemDiscountAmountWithoutGST") = MyRecord.ItemDiscountAmountWithoutGST
                    MyRowD("ItemTotalPriceWithGST") = MyRecord.ItemTotalPriceWithGST
                    MyRowD("ItemTotalPriceWithoutGST") = MyRecord.ItemTotalPriceWithoutGST
                    MyRowD("ItemGSTAmount") = MyRecord.ItemGSTAmount
                    MyRowD("ItemLocalGSTAmount") = MyRecord.ItemLocalGSTAmount
                    MyRowD("ItemLocalGrossTotalWithGST") = MyRecord.ItemLocalGrossTotalWithGST
                    MyRowD("ItemLocalGrossTotalWithoutGST") = MyRecord.ItemLocalGrossTotalWithoutGST
                    MyRowD("ItemLocalDiscountAmountWithGST") = MyRecord.ItemLocalDiscountAmountWithGST
                    MyRowD("ItemLocalDiscountAmountWithoutGST") = MyRecord.ItemLocalDiscountAmountWithoutGST
                    MyRowD("ItemLocalTotalPriceWithGST") = MyRecord.ItemLocalTotalPriceWithGST
                    MyRowD("ItemLocalTotalPriceWithoutGST") = MyRecord.ItemLocalTotalPriceWithoutGST
                    ' The line's item, GST, department, job and deferred-GST account numbers are
                    ' copied directly, independently of the header's accounts.
                    MyRowD("AccountNoItem") = MyRecord.AccountNoItem
                    MyRowD("AccountNoGST") = MyRecord.AccountNoGST
                    MyRowD("AcAccountDepartmentID") = MyRecord.AcAccountDepartmentID
                    MyRowD("AcAccountJobID") = MyRecord.AcAccountJobID
                    MyRowD("ItemGSTAdjustmentAmount") = MyRecord.ItemGSTAdjustmentAmount
                    MyRowD("ItemGSTSystemAmount") = MyRecord.ItemGSTSystemAmount
                    MyRowD("ItemLocalGSTAdjustmentAmount") = MyRecord.ItemLocalGSTAdjustmentAmount
                    MyRowD("ItemLocalGSTSystemAmount") = MyRecord.ItemLocalGSTSystemAmount
                    MyRowD("AccountNoDeferredGST") = MyRecord.AccountNoDeferredGST
                    MyRowD("AcTaxID_SRCA_C") = MyRecord.AcTaxID_SRCA_C
                    MyRowD("AccountNoGST_SRCA_C") = MyRecord.AccountNoGST_SRCA_C
                    MyRowD("ItemGSTAdjustmentAmount_SRCA_C") = MyRecord.ItemGSTAdjustmentAmount_SRCA_C
                    MyRowD("ItemLocalGSTAdjustmentAmount_SRCA_C") = MyRecord.ItemLocalGSTAdjustmentAmount_SRCA_C
                    ' Tariff ID, barcode, third remark and classification ID are mapped to NULL
                    ' when absent.
                    MyRowD("AcTariffID") = If(MyRecord.AcTariffID Is Nothing, DBNull.Value, MyRecord.AcTariffID)
                    MyRowD("StockBarcode") = If(MyRecord.StockBarcode Is Nothing, DBNull.Value, MyRecord.StockBarcode)
                    MyRowD("ItemRemark3") = If(MyRecord.ItemRemark3 Is Nothing, DBNull.Value, MyRecord.ItemRemark3)
                    MyRowD("AcEInvoiceItemClassificationID") = If(MyRecord.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, MyRecord.AcEInvoiceItemClassificationID)
                    ' Description, unit price and tax type are assigned directly. Exemption
                    ' details, measurement, tariff code and origin country go through the DBNull
                    ' mapping.
                    MyRowD("EInvoiceItemDescription") = MyRecord.EInvoiceItemDescription
                    MyRowD("EInvoiceItemUnitPrice") = MyRecord.EInvoiceItemUnitPrice
                    MyRowD("AcEInvoiceItemTaxTypeID") = MyRecord.AcEInvoiceItemTaxTypeID
                    MyRowD("EInvoiceItemTaxRate") = MyRecord.EInvoiceItemTaxRate
                    MyRowD("EInvoiceItemTaxAmount") = MyRecord.EInvoiceItemTaxAmount
                    MyRowD("EInvoiceItemTaxExemptionDetails") = If(MyRecord.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, MyRecord.EInvoiceItemTaxExemptionDetails)
                    MyRowD("EInvoiceItemAmountExemptedFromTax") = MyRecord.EInvoiceItemAmountExemptedFromTax
                    MyRowD("EInvoiceItemSubTotal") = MyRecord.EInvoiceItemSubTotal
                    MyRowD("EInvoiceItemTotalExcludingTax") = MyRecord.EInvoiceItemTotalExcludingTax
                    ' EInvoiceItemQuantity is stored next to ItemQuantity. Both are copied, and
                    ' they are not required to be equal.
                    MyRowD("EInvoiceItemQuantity") = MyRecord.EInvoiceItemQuantity
                    MyRowD("EInvoiceItemMeasurement") = If(MyRecord.EInvoiceItemMeasurement Is Nothing, DBNull.Value, MyRecord.EInvoiceItemMeasurement)
                    MyRowD("EInvoiceItemDiscountRate") = MyRecord.EInvoiceItemDiscountRate
                    MyRowD("EInvoiceItemDiscountAmount") = MyRecord.EInvoiceItemDiscountAmount
                    MyRowD("EInvoiceItemFeeChargeRate") = MyRecord.EInvoiceItemFeeChargeRate
                    MyRowD("EInvoiceItemFeeChargeAmount") = MyRecord.EInvoiceItemFeeChargeAmount
                    MyRowD("EInvoiceItemProductTariffCode") = If(MyRecord.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, MyRecord.EInvoiceItemProductTariffCode)
                    MyRowD("AcEInvoiceItemOriginCountryID") = If(MyRecord.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, MyRecord.AcEInvoiceItemOriginCountryID)
                    ' These are the last line columns set. As with the header, any detail column
                    ' not assigned here stays unset in the new row.
                    MyRowD("ItemAdvanceCostAmount") = MyRecord.ItemAdvanceCostAmount
                    MyRowD("ItemLocalAdvanceCostAmount") = MyRecord.ItemLocalAdvanceCostAmount

                    ' Same rule as the header: only lines added to the table here reach the
                    ' database.
                    MyTableD.Rows.Add(MyRowD)
                Next

                ' The header is written before its lines, so each detail insert runs after the
                ' AcSupInvoiceMID it carries is already in the header table. The two updates run
                ' in one transaction. If the detail update throws, the header row is rolled back,
                ' and the method returns False with the message.
                MyConnection.Open()
                ' When an exception leaves this Using before Commit, disposing the uncommitted
                ' SqlTransaction rolls it back. That rollback is what removes the inserted header
                ' when the lines fail.
                Using MyTransaction As SqlTransaction = MyConnection.BeginTransaction()
                    ' SqlClient refuses to run a command on a connection with a pending local
                    ' transaction unless the command is enlisted in it. The command builder uses
                    ' this select command for its schema read and copies this transaction into the
                    ' INSERT it creates, so this assignment must come before Update.
                    daAcSupInvoiceM.SelectCommand.Transaction = MyTransaction
                    ' The detail adapter needs the same enlistment before its Update below.
                    ' Otherwise its schema read and inserts would run outside the transaction and
                    ' be refused.
                    daAcSupInvoiceD.SelectCommand.Transaction = MyTransaction
                    ' Update returns the number of rows it wrote. With one header and three lines,
                    ' this call returns 1 and the detail call returns 3. Each written row is
                    ' accepted and becomes Unchanged, so a repeat Update on the same table would
                    ' send nothing.
                    daAcSupInvoiceM.Update(MyTableM)
                    ' Update sends each added detail row as its own INSERT, in the order the rows were
                    ' added. On the first failing row it throws and stops, and the rows sent before it
                    ' are rolled back with the header.
                    daAcSupInvoiceD.Update(MyTableD)
                    ' The inserts become permanent only here. If Commit itself throws, the Using
                    ' disposes the transaction, and the Catch returns False with the commit's
                    ' message.
                    MyTransaction.Commit()
                End Using


            End Using

            ' Reached only after both updates returned without throwing.
            MyReturn = True

        Catch ex As Exception
            ' Only the message is kept; the exception's type and stack trace are not passed back
            ' to the caller.
            paramError = ex.Message
            ' The caller cannot tell from False alone whether the failure happened before or after
            ' the database was contacted. Only the message in paramError distinguishes the cases.
            MyReturn = False
        End Try

        ' This is the single exit point. Every path, successful or failed, returns through here
        ' with MyReturn.
        Return MyReturn
    End Function





End Class

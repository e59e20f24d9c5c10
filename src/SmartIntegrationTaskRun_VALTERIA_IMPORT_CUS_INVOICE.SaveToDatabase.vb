#Region "Imports..."
Imports System.IO
Imports CsvHelper
Imports CsvHelper.Configuration.Attributes
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports ValbeRo.EldeNix.DynaMod.Models
Imports VALTERIALibrary
Imports MailBee.Mime
Imports MailBee.SmtpMail
Imports ValbeRo.EldeNix.DynaMod.Tables
#End Region

Partial Public Class SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

#Region "Save To Database Methods..."
    ''' <summary>
    ''' Inserts one invoice header into AcCusInvoiceM and its item lines into AcCusInvoiceD. Returns
    ''' True only when both inserts complete. On any exception it returns False and puts the
    ''' exception message in paramError. paramError is not touched on success, so callers should
    ''' test the return value rather than whether paramError is empty.
    ''' </summary>
    Private Function DoSaveToDatabase(
    ByRef paramMyAcCusInvoiceM As AcCusInvoiceM,
    ByRef paramMyAcCusInvoiceD As List(Of AcCusInvoiceD),
    ByRef paramError As String) As Boolean

        ' Start from False so that any path that does not reach the end of the Try reports
        ' failure.
        DoSaveToDatabase = False

        ' The Try covers the schema load, the row mapping and both writes, so a bad column name, a
        ' rejected value or a database error all end in the Catch.
        Try
            ' SQL Query to Fetch Data
            Dim sqlM As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            ' The condition 1 = 2 is never true, so Fill returns no rows. It only loads each
            ' table's columns and types into the DataTable, which gives the rows below a matching
            ' shape.
            Dim sqlD As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"

            ' Fill opens a closed connection and closes it again when it finishes. The connection
            ' is opened here for the Updates, which share one transaction, and Using disposes it
            ' afterwards.
            Using cn As New SqlConnection(myDBConnection.DBConnectionString)
                ' Create DataAdapters
                Dim daM As New SqlDataAdapter(sqlM, cn)
                ' The builder creates the INSERT command from the single-table SELECT above.
                ' Without it, Update has no InsertCommand and throws. The SELECT must stay a plain
                ' single-table query, because joins or computed columns stop the builder from
                ' generating commands.
                Dim cbM As New SqlCommandBuilder(daM)
                ' The line adapter uses the same cn as the header adapter. That is what lets both
                ' InsertCommands join the one local transaction opened later, because a
                ' SqlTransaction belongs to a single connection.
                Dim daD As New SqlDataAdapter(sqlD, cn)
                ' cbD serves daD alone. The InsertCommand taken from it at the save step is built
                ' from sqlD, so it writes to AcCusInvoiceD with the columns that SELECT returns.
                Dim cbD As New SqlCommandBuilder(daD)

                ' Create DataTables
                Dim dtM As New DataTable("AcCusInvoiceM")
                ' This Fill must run before any rowM assignment. An empty DataTable has no
                ' columns, so every rowM("...") lookup would fail without it.
                daM.Fill(dtM)
                ' dtD is a separate table from dtM, and no DataRelation links the two. Nothing in
                ' memory checks that a line row points at the header row built here.
                Dim dtD As New DataTable("AcCusInvoiceD")
                ' The line table's schema is loaded even when the line list is empty, so the later
                ' Update still has a valid table to work on.
                daD.Fill(dtD)

                ' Map Data from MyAcCusInvoiceM to DataTable
                Dim rowM As DataRow = dtM.NewRow()
                ' Each column name must match an AcCusInvoiceM column exactly. A misspelt or
                ' removed column throws at this assignment, before anything is written. Members
                ' assigned directly, without an Is Nothing check, must hold a value, because a
                ' DataRow column rejects Nothing. If one of them is Nothing, the save fails and
                ' the DataRow error text comes back in paramError.
                rowM("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                ' Values go into the row as Object. If a model value's type differs from the
                ' column type that Fill loaded, the DataRow tries to convert it and throws when it
                ' cannot. That throw reaches the Catch before any write.
                rowM("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                rowM("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                ' DocumentDate is assigned directly, unlike the optional dates further down that
                ' are tested for Nothing. Every header must therefore carry a document date.
                rowM("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                rowM("AcTermID") = paramMyAcCusInvoiceM.AcTermID
                rowM("AcSalesmanID") = paramMyAcCusInvoiceM.AcSalesmanID
                ' The header totals are copied as given. This method never sums the line rows, so
                ' a DocumentItemGrossTotal that differs from the sum of the lines' ItemGrossTotal
                ' is saved without complaint.
                rowM("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                rowM("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                rowM("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                ' DocumentDiscountType and DocumentDiscountAmount are stored side by side.
                ' DocumentNetAmount is not worked out from them here, so whatever the caller
                ' computed is what gets saved.
                rowM("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                rowM("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                rowM("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                ' DocumentCentBalance is copied as given, whatever IsRoundCent holds further down.
                ' Both values come from the caller, and this method applies no rounding.
                rowM("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                rowM("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                ' AcCurrencyID and CurrencyRate are stored as given, and no local amount is
                ' recomputed from the rate. For example, a rate of 4.5 with DocumentFinalAmount
                ' 100 and DocumentLocalFinalAmount 400 is saved unchanged, even though 100 × 4.5
                ' is 450.
                rowM("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                rowM("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                rowM("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                rowM("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                rowM("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                rowM("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                rowM("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                ' Nothing here looks for an earlier invoice with the same RefDocumentNo or
                ' AcCusInvoiceMID. Calling this twice for the same document inserts twice, unless
                ' a database constraint makes the header Update fail.
                rowM("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                rowM("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                rowM("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                rowM("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                rowM("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                rowM("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                rowM("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                ' IsCancel is written as given. A cancelled invoice takes exactly the same insert
                ' path as any other.
                rowM("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                rowM("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                rowM("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                rowM("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                ' The ship-to strings have no Nothing fallback, unlike the optional text on the
                ' line rows. Each of them needs a value before this method is called.
                rowM("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                rowM("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                rowM("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                rowM("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                rowM("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                rowM("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                rowM("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                rowM("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                rowM("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                rowM("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                ' The header's CreateBy, CreateDate, EditBy and EditDate are assigned directly.
                ' The line rows handle the same four fields with Nothing checks, so only the lines
                ' may leave them empty.
                rowM("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                rowM("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                rowM("EditBy") = paramMyAcCusInvoiceM.EditBy
                rowM("EditDate") = paramMyAcCusInvoiceM.EditDate
                ' The header Stamp is copied from the model and not generated here. The line rows
                ' copy their own Stamp the same way.
                rowM("Stamp") = paramMyAcCusInvoiceM.Stamp
                rowM("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID
                ' The header's AcCompanyID is not passed down to the lines. Each line row takes
                ' AcCompanyID from its own object.
                rowM("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                ' IsEnableGST does not change which columns are filled. Every WithGST and
                ' WithoutGST total below is written whether the flag is set or not.
                rowM("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                rowM("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                rowM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                rowM("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                rowM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                rowM("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                rowM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                rowM("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                rowM("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                rowM("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                rowM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                rowM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                rowM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                rowM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                ' AccountNoTrade, AccountNoDiscount, AccountNoTax and the department and job IDs
                ' belong to the header only. The line rows use their own account fields and never
                ' fall back to these.
                rowM("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                rowM("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                rowM("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID
                rowM("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                rowM("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax
                rowM("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                ' AcCusSalesOrderMID has no Nothing check. An invoice that has no sales order
                ' still needs a value here, or the assignment throws.
                rowM("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                rowM("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent
                rowM("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber
                ' SubCompanyIsImport and SubCompanyActionBy are written directly, while
                ' SubCompanyActionDate just below may end up NULL. A row can therefore name an
                ' action taker with no action date.
                rowM("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                rowM("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' A DataRow column does not accept Nothing. An empty optional date has to be
                ' written as DBNull.Value, which the INSERT sends as SQL NULL. The same pattern is
                ' repeated for every optional date below.
                If paramMyAcCusInvoiceM.SubCompanyActionDate Is Nothing Then
                    ' DBNull.Value reaches the INSERT as NULL. If the column is declared NOT NULL
                    ' in the database, the header Update throws and the transaction is never
                    ' committed.
                    rowM("SubCompanyActionDate") = DBNull.Value
                Else
                    ' When a nullable date holds a value, assigning it boxes the plain Date, so
                    ' the DataRow gets an ordinary date. Boxing an empty nullable gives Nothing
                    ' instead, which is why the Is Nothing branch comes first.
                    rowM("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If
                ' IsEnableSVT and IsEnableSLT are plain flags copied as given. No column below
                ' depends on them in this method.
                rowM("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                rowM("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                rowM("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                rowM("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID
                ' IsEnableEInvoiceMYS does not gate anything here. All the e-invoice columns that
                ' follow are filled whether it is True or False.
                rowM("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                ' The flow, status and overall status IDs are assigned without Nothing checks, so
                ' each must hold a value even before any e-invoice has been sent.
                rowM("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                rowM("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                rowM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID
                ' Each end of the consolidated e-invoice eligibility window is checked on its own,
                ' so a window with only a start date or only an end date is stored as given.
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    ' The From date is never compared with the To date. A From that falls after
                    ' its To is stored exactly as given.
                    rowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                ' The scheduled submit date is checked only for Nothing. Nothing tests that it
                ' lies between the From and To dates above.
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    rowM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    rowM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                ' The single e-invoice eligibility window is stored the same way as the
                ' consolidated one above. Either end may be empty.
                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    ' As with the consolidated window, From and To are not compared here. Each end
                    ' turns into NULL only when it is Nothing.
                    rowM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                ' EInvoiceEligibleScheduledSubmitDate is handled on its own. It may hold a date
                ' while both ends of its window are NULL.
                If paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    rowM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If
                ' The request-reject window follows the same per-end Nothing rule. An open window
                ' with only a start date is allowed.
                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    rowM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    rowM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                ' The cancel window is stored independently of EInvoiceCancelReason and of the
                ' cancel request and response fields further down.
                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    rowM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    rowM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                ' IsConsolidatedEInvoice is written without checking it against the consolidated
                ' dates or EInvoiceDocumentNumber_Consolidated. A True flag with NULL consolidated
                ' dates is saved as it stands.
                rowM("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                rowM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                ' The supplier and buyer registration names are assigned directly. An empty party
                ' name must still be a string rather than Nothing.
                rowM("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                rowM("EInvoiceRegName_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegName_Buyer
                rowM("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                rowM("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                ' EInvoiceSupplierRegType does not pick which registration number gets saved. All
                ' four supplier number columns that follow are written, whatever the type says.
                rowM("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                rowM("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                rowM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                rowM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                rowM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                rowM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY
                rowM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                rowM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                ' The email is stored as raw text. No format check happens in this method.
                rowM("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier
                rowM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                rowM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                rowM("EInvoiceRegTIN_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Buyer
                rowM("EInvoiceRegNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Buyer
                ' The buyer block mirrors the supplier block. The flag, the type and all four
                ' number columns are written regardless of each other.
                rowM("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                rowM("EInvoiceBuyerRegType") = paramMyAcCusInvoiceM.EInvoiceBuyerRegType
                rowM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                rowM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                rowM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                rowM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY
                rowM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer
                rowM("EInvoiceRegEmail_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Buyer
                ' Address lines, postal zone and city go in as text, while state and country go in
                ' as IDs. None of these is checked against the others here.
                rowM("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                rowM("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                rowM("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                rowM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                rowM("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                rowM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                rowM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier
                rowM("EInvoiceAddressLine0_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Buyer
                rowM("EInvoiceAddressLine1_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Buyer
                rowM("EInvoiceAddressLine2_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Buyer
                rowM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer
                rowM("EInvoiceAddressCityName_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Buyer
                rowM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer
                rowM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer
                rowM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                rowM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Buyer
                ' EInvoiceVersion is stored as given. This method does not choose or check a
                ' version.
                rowM("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                rowM("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                ' EInvoiceDocumentNumber and EInvoiceDocumentNumber_Consolidated are separate
                ' columns, both filled from the model. One is never derived from the other.
                rowM("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                rowM("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                ' EInvoiceCancelReason has no Nothing fallback. An invoice that was never
                ' cancelled still needs a non-Nothing value here.
                rowM("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                ' EInvoiceDate and EInvoiceDateTime get no Is Nothing check, unlike the other
                ' dates, so callers must always fill them.
                rowM("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                ' EInvoiceDateTime is a separate column from EInvoiceDate. Nothing checks that its
                ' date part matches EInvoiceDate.
                rowM("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime
                ' The signature text is copied as given. It is not produced or verified in this
                ' method.
                rowM("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                rowM("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                ' EInvoiceCurrencyRate is kept apart from the header's CurrencyRate and never
                ' compared with it. A header rate of 4.5 and an e-invoice rate of 4.6 would both
                ' be saved.
                rowM("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate
                ' AcEInvoiceBillingFrequencyID is assigned directly, even though the billing
                ' period dates that follow may both be NULL.
                rowM("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID
                ' The billing period start and end are optional independently. An empty one
                ' becomes NULL rather than a default date.
                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    rowM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    rowM("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    ' The end date is not compared with the start date. A start with no end is
                    ' saved with a NULL end date.
                    rowM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    rowM("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                ' The document-level tax type ID is stored separately from each line's
                ' AcEInvoiceItemTaxTypeID. Nothing checks that the lines agree with it.
                rowM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                ' The per-tax-type tax amount and taxable amount are copied as given. They are not
                ' summed from the lines.
                rowM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                rowM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                rowM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                rowM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals are not checked against each other. For example, 100.00
                ' excluding tax, 6.00 tax and 105.00 including tax would be stored as they are,
                ' though 100.00 plus 6.00 is 106.00.
                rowM("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                rowM("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                rowM("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                rowM("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                rowM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                rowM("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                ' The payable and rounding amounts come from the caller. This method does no
                ' rounding of its own.
                rowM("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                rowM("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount
                rowM("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                ' The supplier bank account number is stored as text, exactly as supplied.
                rowM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                rowM("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                ' The prepayment amount is written directly, but its dates may be NULL. For
                ' example, an amount of 50 with no EInvoicePrePaymentDate is saved as 50 with a
                ' NULL date.
                rowM("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount
                If paramMyAcCusInvoiceM.EInvoicePrePaymentDate Is Nothing Then
                    rowM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    rowM("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If
                ' The prepayment date and date-time are checked one at a time. One can be NULL
                ' while the other holds a value.
                If paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime Is Nothing Then
                    rowM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    rowM("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If
                ' The prepayment and bill reference numbers are assigned directly. Each must be a
                ' string rather than Nothing.
                rowM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                rowM("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber
                ' Neither shipping flag affects what gets written. All the shipping recipient
                ' columns below are filled even when EInvoiceIsShippingRecipientApplicable is
                ' False.
                rowM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                rowM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                ' The recipient name and address text are assigned directly, with state and
                ' country stored as IDs, in the same way as the supplier and buyer blocks.
                rowM("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                rowM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                rowM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                rowM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                rowM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                rowM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                rowM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                rowM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                rowM("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                rowM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber
                ' As for supplier and buyer, the recipient's type flag does not limit which of the
                ' four number columns get saved.
                rowM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                rowM("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                rowM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                rowM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                rowM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                rowM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                ' The customs, incoterms, trade agreement and exporter fields are plain text
                ' copied as given. They have no Nothing fallback.
                rowM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                rowM("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                rowM("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                rowM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                rowM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                ' The additional discount and fee amounts are stored separately from the document
                ' totals above. They are not added into those totals here.
                rowM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                rowM("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                ' EInvoiceOtherChargesIsEnabled does not gate the next two columns. The charge
                ' amount and reason are written even when it is False.
                rowM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                rowM("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                rowM("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason
                ' The submission and validation UUIDs have no Nothing check. An invoice that has
                ' not been submitted still needs a value in each.
                rowM("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID
                rowM("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                ' The validation timestamps are NULL until the invoice has been validated, so they
                ' are written as DBNull when empty.
                If paramMyAcCusInvoiceM.EInvoiceValidationDateTime Is Nothing Then
                    rowM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    ' A validated invoice carries both a date-time and a date. Each is stored on
                    ' its own, with no check that the two agree.
                    rowM("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusInvoiceM.EInvoiceValidationDate Is Nothing Then
                    rowM("EInvoiceValidationDate") = DBNull.Value
                Else
                    rowM("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If
                ' The validation link is stored as text. It is not built or checked here.
                rowM("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink
                rowM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                rowM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                ' EInvoiceSubmissionDocumentIsRejected and the rejection error fields after it are
                ' written together from the model. The error fields are filled even when the flag
                ' is False.
                rowM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                rowM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                rowM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                rowM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                rowM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                ' The request and response dates for each submission, status query and cancel call
                ' are optional. A call that has not happened yet is saved with NULL dates.
                If paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate Is Nothing Then
                    ' The submission request date may be NULL, while EInvoiceSubmissionRequestBy
                    ' and EInvoiceSubmissionRequestBody after it are assigned directly and must
                    ' hold values.
                    rowM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    rowM("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If
                rowM("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                ' The schema loaded by this Fill sets no string length limits, so a long request
                ' body is neither cut nor refused while the row is built. Only the server can
                ' reject it, at the header Update.
                rowM("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody
                If paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate Is Nothing Then
                    ' The response date is handled independently of the request date. A response
                    ' date with a NULL request date is saved as it stands.
                    rowM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    rowM("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If
                rowM("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                rowM("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                ' The error flag and HTTP status code are copied from the model. They are not
                ' derived here from EInvoiceSubmissionResponseBody.
                rowM("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                rowM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                rowM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                rowM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                rowM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                rowM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    ' The get-submission request and response dates follow the same per-field NULL
                    ' rule as the submission dates above.
                    rowM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                rowM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                rowM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    rowM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                rowM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                rowM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                ' The get-submission error fields are written whatever
                ' EInvoiceGetSubmissionResponseIsError holds.
                rowM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                rowM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                rowM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                rowM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                rowM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                rowM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                rowM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                ' EInvoiceGetSubmissionOutputDocumentCount is copied as given. It is not compared
                ' with the number of lines being inserted.
                rowM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    ' The received date-time from the get-submission output is optional. Every
                    ' other output field in this group is assigned directly.
                    rowM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                ' The overall status text is stored apart from AcEInvoiceDocumentOverallStatusID.
                ' Nothing here keeps the two in step.
                rowM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                rowM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                rowM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                rowM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                rowM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                rowM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                rowM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                rowM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                rowM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                rowM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                rowM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    ' The issued, received and validated date-times are each checked for Nothing
                    ' on their own. Any mix of filled and NULL values is saved as given.
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                ' These totals are not compared with DocumentFinalAmount or the other e-invoice
                ' totals set above.
                rowM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                rowM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                rowM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                rowM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                ' The status text is stored separately from AcEInvoiceDocumentStatusID and is not
                ' reconciled with it.
                rowM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    ' The cancel and reject-request date-times are optional and independent of
                    ' each other.
                    rowM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    rowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                ' The status reason and the created-by user ID are assigned directly, without a
                ' Nothing fallback.
                rowM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                rowM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusInvoiceM.EInvoiceCancelRequestDate Is Nothing Then
                    ' The cancel request and response dates may be NULL, while the text fields
                    ' beside them must still hold values.
                    rowM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    rowM("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If
                rowM("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                rowM("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody
                If paramMyAcCusInvoiceM.EInvoiceCancelResponseDate Is Nothing Then
                    rowM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    rowM("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If
                rowM("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                rowM("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                ' The cancel error flag and error fields are written together from the model,
                ' whatever the flag holds.
                rowM("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                rowM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                rowM("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                rowM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                rowM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                rowM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails
                ' The process stamp, name and by fields are assigned directly, while the start and
                ' end dates that follow may be NULL.
                rowM("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                rowM("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                rowM("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If paramMyAcCusInvoiceM.EInvoiceProcessStartDate Is Nothing Then
                    rowM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    rowM("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If
                ' The end date is not compared with the start date. A start with no end is saved
                ' with a NULL EInvoiceProcessEndDate.
                If paramMyAcCusInvoiceM.EInvoiceProcessEndDate Is Nothing Then
                    rowM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    rowM("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If
                ' The process log text is stored whole. It is not trimmed or checked here.
                rowM("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog
                ' The self-service URL is stored as plain text.
                rowM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl
                ' These header match fields are not copied to the lines. Each line row takes
                ' MatchType, MatchDocumentNo and MatchItemNo from its own object.
                rowM("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                rowM("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                rowM("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber

                ' Rows.Add marks the row as Added, so the later Update sends it as an INSERT. This
                ' method never updates an existing invoice. Nothing reaches the database until
                ' Update runs.
                dtM.Rows.Add(rowM)

                ' Invoice Details
                For Each itemM As AcCusInvoiceD In paramMyAcCusInvoiceD
                    ' Every line row is built before any write happens. A failing assignment in
                    ' any line therefore stops the save before the header is inserted. An empty
                    ' list gives a header with no lines and still returns True.
                    Dim rowD As DataRow = dtD.NewRow()
                    ' Both IDs are taken from the line object as given. The header's
                    ' AcCusInvoiceMID is not copied here, so the caller must set each line's
                    ' AcCusInvoiceMID to match the header.
                    rowD("AcCusInvoiceDID") = itemM.AcCusInvoiceDID
                    rowD("AcCusInvoiceMID") = itemM.AcCusInvoiceMID
                    ' ItemNo and ItemDisplaySeq are copied as given, in list order, and are not
                    ' renumbered. dtD is given no key here, so duplicate values between lines are
                    ' not caught while the rows are built.
                    rowD("ItemNo") = itemM.ItemNo
                    rowD("ItemDisplaySeq") = itemM.ItemDisplaySeq
                    ' The line's AcCompanyID comes from the line object, not the header. A line
                    ' whose company differs from the header's is saved that way.
                    rowD("AcCompanyID") = itemM.AcCompanyID
                    ' The stock and unit IDs are assigned directly and must hold values. They are
                    ' not looked up or checked here.
                    rowD("AcStockID") = itemM.AcStockID
                    rowD("AcStockUOMID") = itemM.AcStockUOMID
                    ' The line amounts are not recomputed. A unit price of 2.50 and a quantity of
                    ' 4 make 10.00, yet ItemGrossTotal is stored as given even if it says 9.00.
                    rowD("ItemUnitPrice") = itemM.ItemUnitPrice
                    rowD("ItemQuantity") = itemM.ItemQuantity
                    rowD("ItemGrossTotal") = itemM.ItemGrossTotal
                    ' Optional line fields use the If operator to swap Nothing for DBNull.Value,
                    ' for the same DataRow reason as the header dates.
                    rowD("ItemDiscountType") = If(itemM.ItemDiscountType Is Nothing, DBNull.Value, itemM.ItemDiscountType)
                    ' ItemTotalPrice is not worked out as gross minus discount. A gross of 10.00
                    ' with a discount of 1.00 and a total of 9.50 would be saved unchanged.
                    rowD("ItemDiscountAmount") = itemM.ItemDiscountAmount
                    rowD("ItemTotalPrice") = itemM.ItemTotalPrice
                    ' ItemCurrencyRate belongs to the line and is never checked against the
                    ' header's CurrencyRate.
                    rowD("ItemCurrencyRate") = itemM.ItemCurrencyRate
                    ' The local gross, discount and total amounts come from the caller. They are
                    ' not multiplied out from ItemCurrencyRate here.
                    rowD("ItemLocalGrossTotal") = itemM.ItemLocalGrossTotal
                    rowD("ItemLocalDiscountAmount") = itemM.ItemLocalDiscountAmount
                    rowD("ItemLocalTotalPrice") = itemM.ItemLocalTotalPrice
                    rowD("ItemRemark1") = If(itemM.ItemRemark1 Is Nothing, DBNull.Value, itemM.ItemRemark1)
                    rowD("ItemRemark2") = If(itemM.ItemRemark2 Is Nothing, DBNull.Value, itemM.ItemRemark2)
                    ' MatchIsActive and MatchItemNo are assigned directly, while MatchType and
                    ' MatchDocumentNo may become NULL. An active match can therefore be saved with
                    ' no document number.
                    rowD("MatchIsActive") = itemM.MatchIsActive
                    rowD("MatchType") = If(itemM.MatchType Is Nothing, DBNull.Value, itemM.MatchType)
                    rowD("MatchDocumentNo") = If(itemM.MatchDocumentNo Is Nothing, DBNull.Value, itemM.MatchDocumentNo)
                    rowD("MatchItemNo") = itemM.MatchItemNo
                    ' Unlike the header's CreateBy, a line's CreateBy may be Nothing and is then
                    ' saved as NULL.
                    rowD("CreateBy") = If(itemM.CreateBy Is Nothing, DBNull.Value, itemM.CreateBy)
                    ' The If operator evaluates only the branch it returns, so .Value is read only
                    ' when CreateDate has a value. Reading .Value of an empty date would throw.
                    rowD("CreateDate") = If(itemM.CreateDate Is Nothing, DBNull.Value, itemM.CreateDate.Value)
                    rowD("EditBy") = If(itemM.EditBy Is Nothing, DBNull.Value, itemM.EditBy)
                    ' EditDate is unwrapped the same way, so a line that was never edited is saved
                    ' with a NULL EditDate.
                    rowD("EditDate") = If(itemM.EditDate Is Nothing, DBNull.Value, itemM.EditDate.Value)
                    ' The line Stamp is assigned directly, without a Nothing check, so each line
                    ' must carry one.
                    rowD("Stamp") = itemM.Stamp
                    ' A line with no AcTaxID is saved with NULL, while the GST fields that follow
                    ' are still written directly.
                    rowD("AcTaxID") = If(itemM.AcTaxID Is Nothing, DBNull.Value, itemM.AcTaxID)
                    ' The GST flags are assigned directly. They do not affect how the WithGST and
                    ' WithoutGST amounts below are filled.
                    rowD("ItemIsGSTInclusive") = itemM.ItemIsGSTInclusive
                    rowD("ItemIsCapitalGoods") = itemM.ItemIsCapitalGoods
                    ' ItemGSTPercent and ItemGSTAmount are not checked against each other or
                    ' against the line totals.
                    rowD("ItemGSTPercent") = itemM.ItemGSTPercent
                    ' Each WithGST and WithoutGST pair is copied as given. One is never computed
                    ' from the other and ItemGSTPercent.
                    rowD("ItemUnitPriceInput") = itemM.ItemUnitPriceInput
                    rowD("ItemUnitPriceWithGST") = itemM.ItemUnitPriceWithGST
                    rowD("ItemUnitPriceWithoutGST") = itemM.ItemUnitPriceWithoutGST
                    rowD("ItemGrossTotalWithGST") = itemM.ItemGrossTotalWithGST
                    rowD("ItemGrossTotalWithoutGST") = itemM.ItemGrossTotalWithoutGST
                    rowD("ItemDiscountAmountWithGST") = itemM.ItemDiscountAmountWithGST
                    rowD("ItemDiscountAmountWithoutGST") = itemM.ItemDiscountAmountWithoutGST
                    rowD("ItemTotalPriceWithGST") = itemM.ItemTotalPriceWithGST
                    rowD("ItemTotalPriceWithoutGST") = itemM.ItemTotalPriceWithoutGST
                    rowD("ItemGSTAmount") = itemM.ItemGSTAmount
                    rowD("ItemLocalGSTAmount") = itemM.ItemLocalGSTAmount
                    rowD("ItemLocalGrossTotalWithGST") = itemM.ItemLocalGrossTotalWithGST
                    rowD("ItemLocalGrossTotalWithoutGST") = itemM.ItemLocalGrossTotalWithoutGST
                    rowD("ItemLocalDiscountAmountWithGST") = itemM.ItemLocalDiscountAmountWithGST
                    rowD("ItemLocalDiscountAmountWithoutGST") = itemM.ItemLocalDiscountAmountWithoutGST
                    rowD("ItemLocalTotalPriceWithGST") = itemM.ItemLocalTotalPriceWithGST
                    rowD("ItemLocalTotalPriceWithoutGST") = itemM.ItemLocalTotalPriceWithoutGST
                    ' AccountNoItem and AccountNoGST are assigned directly, with no fallback to
                    ' the header's account numbers.
                    rowD("AccountNoItem") = itemM.AccountNoItem
                    rowD("AccountNoGST") = itemM.AccountNoGST
                    ' The department and job IDs come only from the line. Unlike the salesman,
                    ' they never fall back to the header's values.
                    rowD("AcAccountDepartmentID") = itemM.AcAccountDepartmentID
                    rowD("AcAccountJobID") = itemM.AcAccountJobID
                    ' The four channel references are optional on their own. Any of them may be
                    ' NULL while the others hold values.
                    rowD("AcDocumentChannelID") = If(itemM.AcDocumentChannelID Is Nothing, DBNull.Value, itemM.AcDocumentChannelID)
                    rowD("AcDocumentChannelStoreID") = If(itemM.AcDocumentChannelStoreID Is Nothing, DBNull.Value, itemM.AcDocumentChannelStoreID)
                    rowD("AcDocumentChannelOrderID") = If(itemM.AcDocumentChannelOrderID Is Nothing, DBNull.Value, itemM.AcDocumentChannelOrderID)
                    rowD("AcDocumentChannelOrderItemID") = If(itemM.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, itemM.AcDocumentChannelOrderItemID)
                    ' A line without its own salesman inherits the header's salesman. For example,
                    ' a line with AcSalesmanID Nothing on a header with AcSalesmanID 5 is saved
                    ' with 5. If both are Nothing, there is no DBNull fallback, so the assignment
                    ' fails.
                    rowD("AcSalesmanID") = If(itemM.AcSalesmanID Is Nothing, paramMyAcCusInvoiceM.AcSalesmanID, itemM.AcSalesmanID)
                    ' The second salesman has no header fallback and is stored as NULL when
                    ' missing.
                    rowD("AcSalesmanID02") = If(itemM.AcSalesmanID02 Is Nothing, DBNull.Value, itemM.AcSalesmanID02)
                    ' Both commission amounts are written directly. SalesmanCommissionAmount02 is
                    ' saved even when AcSalesmanID02 ends up NULL.
                    rowD("SalesmanCommissionAmount") = itemM.SalesmanCommissionAmount
                    rowD("SalesmanCommissionAmount02") = itemM.SalesmanCommissionAmount02
                    rowD("AcTariffID") = If(itemM.AcTariffID Is Nothing, DBNull.Value, itemM.AcTariffID)
                    rowD("AcDocumentMarketplaceOrderID") = If(itemM.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, itemM.AcDocumentMarketplaceOrderID)
                    rowD("AcDocumentMarketplaceChannelName") = If(itemM.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, itemM.AcDocumentMarketplaceChannelName)
                    ' StockBarcode is optional and is not checked against AcStockID.
                    rowD("StockBarcode") = If(itemM.StockBarcode Is Nothing, DBNull.Value, itemM.StockBarcode)
                    rowD("ItemRemark3") = If(itemM.ItemRemark3 Is Nothing, DBNull.Value, itemM.ItemRemark3)
                    rowD("AcEInvoiceItemClassificationID") = If(itemM.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, itemM.AcEInvoiceItemClassificationID)
                    ' The item description is assigned directly and must hold a value, unlike the
                    ' optional remarks.
                    rowD("EInvoiceItemDescription") = itemM.EInvoiceItemDescription
                    rowD("EInvoiceItemUnitPrice") = itemM.EInvoiceItemUnitPrice
                    ' The line's tax type, rate and amount are assigned directly. They are not
                    ' compared with the header's document-level tax type.
                    rowD("AcEInvoiceItemTaxTypeID") = itemM.AcEInvoiceItemTaxTypeID
                    rowD("EInvoiceItemTaxRate") = itemM.EInvoiceItemTaxRate
                    rowD("EInvoiceItemTaxAmount") = itemM.EInvoiceItemTaxAmount
                    rowD("EInvoiceItemTaxExemptionDetails") = If(itemM.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, itemM.EInvoiceItemTaxExemptionDetails)
                    rowD("EInvoiceItemAmountExemptedFromTax") = itemM.EInvoiceItemAmountExemptedFromTax
                    rowD("EInvoiceItemSubTotal") = itemM.EInvoiceItemSubTotal
                    rowD("EInvoiceItemTotalExcludingTax") = itemM.EInvoiceItemTotalExcludingTax
                    ' EInvoiceItemQuantity is stored apart from ItemQuantity, and the two are not
                    ' compared.
                    rowD("EInvoiceItemQuantity") = itemM.EInvoiceItemQuantity
                    rowD("EInvoiceItemMeasurement") = If(itemM.EInvoiceItemMeasurement Is Nothing, DBNull.Value, itemM.EInvoiceItemMeasurement)
                    ' The discount and fee rates are stored next to their amounts. No amount is
                    ' worked out from its rate here.
                    rowD("EInvoiceItemDiscountRate") = itemM.EInvoiceItemDiscountRate
                    rowD("EInvoiceItemDiscountAmount") = itemM.EInvoiceItemDiscountAmount
                    rowD("EInvoiceItemFeeChargeRate") = itemM.EInvoiceItemFeeChargeRate
                    rowD("EInvoiceItemFeeChargeAmount") = itemM.EInvoiceItemFeeChargeAmount
                    ' The tariff code and origin country are optional and fall back to NULL on
                    ' their own.
                    rowD("EInvoiceItemProductTariffCode") = If(itemM.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, itemM.EInvoiceItemProductTariffCode)
                    rowD("AcEInvoiceItemOriginCountryID") = If(itemM.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, itemM.AcEInvoiceItemOriginCountryID)
                    ' Only these optional references fall back to NULL. The other line columns are
                    ' assigned directly and must hold a value.
                    rowD("AcINCardPointExemptID") = If(itemM.AcINCardPointExemptID Is Nothing, DBNull.Value, itemM.AcINCardPointExemptID)
                    ' NewRow only creates a row that matches the table's shape. Without Rows.Add
                    ' the line never joins dtD, so Update would not insert it.
                    dtD.Rows.Add(rowD)
                Next

                ' Save to Database
                daM.InsertCommand = cbM.GetInsertCommand()
                ' The builder's commands are assigned to the adapters so the lines below can
                ' attach the transaction to these exact objects. Otherwise Update would use
                ' builder commands with no transaction, which SqlClient refuses while the
                ' connection holds a pending local transaction.
                daD.InsertCommand = cbD.GetInsertCommand()
                ' BeginTransaction needs an open connection, and the earlier Fill calls left cn
                ' closed.
                cn.Open()
                ' Disposing a SqlTransaction that was never committed rolls it back. Any exception
                ' before Commit therefore undoes both Updates as it leaves this block.
                Using myTrans As SqlTransaction = cn.BeginTransaction()
                    ' Both InsertCommands are enlisted before either Update runs, so the header
                    ' and line inserts belong to the same unit of work.
                    daM.InsertCommand.Transaction = myTrans
                    daD.InsertCommand.Transaction = myTrans
                    ' dtM holds one Added row, so this sends a single INSERT. The row count that
                    ' Update returns is not checked.
                    daM.Update(dtM)
                    ' This runs only after the header Update has returned, so line rows are inserted
                    ' after their header row exists. If the header insert throws, no line is written;
                    ' if a line insert throws, the header is not committed either.
                    daD.Update(dtD)
                    ' Commit is the only point where the inserts become permanent. If it throws,
                    ' control goes to the Catch and True is never set.
                    myTrans.Commit()
                End Using
            End Using

            ' This is reached only after both Updates have completed and the connection has been
            ' disposed.
            DoSaveToDatabase = True
        Catch ex As Exception
            ' Only the message is kept. The exception type and stack are not passed back to the
            ' caller.
            paramError = ex.Message
            ' Because both writes run inside one transaction, an exception raised before Commit
            ' means neither the header nor any of its lines stays in the database when False is
            ' returned.
            DoSaveToDatabase = False
        End Try
    End Function
#End Region
End Class

Imports FlexCel.Core

Imports FlexCel.Pdf


Imports Stimulsoft.Base.Drawing
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Export
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports CsvHelper

Imports System.IO
Imports DevExpress.XtraEditors
Imports DevExpress.Spreadsheet
Imports ValbeRo.EldeNix.AccountV2.Models

Imports SmartAccLibrary.CommonFunctions
Imports System.Runtime
Imports System.Runtime.ConstrainedExecution
Imports ValbeRo.AcPOMModule.Models


Imports BoostApiSDK.BoostApi
Imports BoostApiSDK.BoostApi.Models
Imports LazopSdk
Imports LazopSdk.Domain

Imports SmartGrabMartIntegration
Imports SmartGrabMartIntegration.SmartGrabMartBusinessController

Imports SmartGrabFoodIntegration
Imports SmartGrabFoodIntegration.SmartGrabFoodBusinessController
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports ValbeRo.CommonFunctions

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase


    ''' <summary>
    ''' Inserts one debit note header and its item lines as new rows. Returns True only when both
    ''' inserts finish. On any exception it returns False and puts the exception message in
    ''' paramError; on success paramError is left as it was. The header and lines passed in are only
    ''' read here.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusDebitNoteM As SmartAcc.DynaMod.Models.AcCusDebitNoteM, ByRef paramMyAcCusDebitNoteD As List(Of SmartAcc.DynaMod.Models.AcCusDebitNoteD), ByRef paramError As String, ByRef paramAcCusDebitNoteMFromExcel As DataTable) As Boolean
        ' Starts as False, so every path that leaves the Try early through an exception, whether
        ' from a column lookup, a Fill, either Update or the Commit, returns False without
        ' touching this variable again.
        Dim results As Boolean = False
        ' The Try wraps both Using blocks, so the transaction and the connection are disposed on
        ' the way out before the Catch runs, and any rollback on disposal has already happened by
        ' the time paramError is set.
        Try
            ' The condition 1 = 2 matches no row, so Fill returns only the column layout. The
            ' M_Row("...") lookups resolve their names against that layout, and SqlCommandBuilder
            ' reads it to build the INSERT. A column name not in the table throws at assignment,
            ' before anything is written.
            Dim M_Cmd = "SELECT * FROM AcCusDebitNoteM WHERE 1 = 2"
            ' Uses the same no-row query for the line table, so D_DataTable gets the line column
            ' layout and D_CB has a SELECT from which to derive the line INSERT.
            Dim D_Cmd = "SELECT * FROM AcCusDebitNoteD WHERE 1 = 2"

            ' Fill opens this connection when it is closed and closes it again afterwards. It is
            ' opened explicitly before the inserts so both run in one transaction. The Using
            ' block disposes it even when an exception jumps to the Catch.
            Using SQLDBConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' The adapter's SelectCommand is bound to SQLDBConn. That same command object is
                ' later given the transaction, because the builder runs it again when it generates
                ' the INSERT.
                Dim M_DA As New SqlDataAdapter(M_Cmd, SQLDBConn)
                ' SqlCommandBuilder builds the INSERT from the SELECT above when Update runs, so
                ' it must stay attached to M_DA until then. Only new rows are added here, so the
                ' INSERT is the only command used.
                Dim M_CB As New SqlCommandBuilder(M_DA)
                ' Both adapters share SQLDBConn, and that is what lets the header and line inserts
                ' join the one transaction opened later; a command on another connection could not
                ' take part in it.
                Dim D_DA As New SqlDataAdapter(D_Cmd, SQLDBConn)
                ' Builds the line INSERT from D_Cmd in the same way as M_CB does for the header.
                Dim D_CB As New SqlCommandBuilder(D_DA)

                ' Fill uses the default missing-schema action, which copies only column names and
                ' types. The table therefore has no primary key, length limit or NOT NULL rule, so
                ' a duplicate key, overlong text or missing required value is not caught on
                ' assignment and surfaces as a SqlException from Update.
                Dim M_DataTable As New DataTable("AcCusDebitNoteM")
                ' Fill opens and closes the connection by itself; D_DA.Fill below does the same
                ' again.
                M_DA.Fill(M_DataTable)
                ' The line table gets its layout the same way and starts empty, so after the loop
                ' every row in it is one that this method added.
                Dim D_DataTable As New DataTable("AcCusDebitNoteD")
                ' Like the header Fill, this round trip happens before the transaction begins, so
                ' both schema reads run outside it on a connection that Fill opens and closes.
                D_DA.Fill(D_DataTable)

                ' Only one header row is built per call, so M_DA.Update inserts exactly one
                ' header.
                Dim M_Row As DataRow
                ' NewRow starts each column at its default, which is DBNull for columns created by
                ' Fill, so any header column not assigned below stays DBNull in the row.
                M_Row = M_DataTable.NewRow
                ' The header key comes from the caller. If that key already exists, M_DA.Update
                ' throws and the method returns False. Because the header insert runs first, no
                ' line is written in that case.
                M_Row("AcCusDebitNoteMID") = paramMyAcCusDebitNoteM.AcCusDebitNoteMID
                ' Customer and location are copied as given. Nothing here checks that they exist,
                ' so an unknown value is rejected only if the database enforces it when the row is
                ' inserted.
                M_Row("AcCustomerID") = paramMyAcCusDebitNoteM.AcCustomerID
                M_Row("AcLocationID") = paramMyAcCusDebitNoteM.AcLocationID
                ' DocumentDate is copied without a Nothing check, unlike the optional dates
                ' further down, which each get an explicit NULL branch.
                M_Row("DocumentDate") = paramMyAcCusDebitNoteM.DocumentDate
                ' A Nothing or empty term falls back to "CASH". Whitespace-only text is not empty,
                ' so it is kept as given.
                M_Row("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcTermID), "CASH", paramMyAcCusDebitNoteM.AcTermID)
                ' A Nothing or empty salesman falls back to "NA". Whitespace-only text is kept as
                ' given.
                M_Row("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcSalesmanID), "NA", paramMyAcCusDebitNoteM.AcSalesmanID)
                ' The header totals are stored exactly as passed and are not recomputed from the
                ' line amounts in paramMyAcCusDebitNoteD, so the caller has to make the header and
                ' line figures agree.
                M_Row("DocumentItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentItemGrossTotal
                M_Row("DocumentItemDiscountTotal") = paramMyAcCusDebitNoteM.DocumentItemDiscountTotal
                M_Row("DocumentItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentItemTotalPrice
                ' The discount type and discount amount are copied as a pair, and no check ties
                ' the amount to the type.
                M_Row("DocumentDiscountType") = paramMyAcCusDebitNoteM.DocumentDiscountType
                M_Row("DocumentDiscountAmount") = paramMyAcCusDebitNoteM.DocumentDiscountAmount
                M_Row("DocumentNetAmount") = paramMyAcCusDebitNoteM.DocumentNetAmount
                M_Row("DocumentCentBalance") = paramMyAcCusDebitNoteM.DocumentCentBalance
                M_Row("DocumentFinalAmount") = paramMyAcCusDebitNoteM.DocumentFinalAmount
                ' Currency and rate are copied unchanged. The local-currency amounts that follow
                ' are not derived from the foreign amounts with this rate here, so they are stored
                ' as the caller computed them.
                M_Row("AcCurrencyID") = paramMyAcCusDebitNoteM.AcCurrencyID
                M_Row("CurrencyRate") = paramMyAcCusDebitNoteM.CurrencyRate
                ' If CurrencyRate is 4.5 and DocumentItemTotalPrice is 100, the value stored in
                ' DocumentLocalItemTotalPrice is whatever the model holds, whether or not it is
                ' 450, because no multiplication happens in this method.
                M_Row("DocumentLocalItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentLocalItemTotalPrice
                M_Row("DocumentLocalDiscountAmount") = paramMyAcCusDebitNoteM.DocumentLocalDiscountAmount
                M_Row("DocumentLocalNetAmount") = paramMyAcCusDebitNoteM.DocumentLocalNetAmount
                M_Row("DocumentLocalCentBalance") = paramMyAcCusDebitNoteM.DocumentLocalCentBalance
                M_Row("DocumentLocalFinalAmount") = paramMyAcCusDebitNoteM.DocumentLocalFinalAmount
                ' The link to a customer invoice is stored as given. The method does not look the
                ' invoice up or check that it belongs to the same customer.
                M_Row("AcCusInvoiceMID") = paramMyAcCusDebitNoteM.AcCusInvoiceMID
                M_Row("DocumentReason") = paramMyAcCusDebitNoteM.DocumentReason
                M_Row("RefDocumentNo") = paramMyAcCusDebitNoteM.RefDocumentNo
                M_Row("DocumentRemark") = paramMyAcCusDebitNoteM.DocumentRemark
                M_Row("ExtraRemark1") = paramMyAcCusDebitNoteM.ExtraRemark1
                M_Row("ExtraRemark2") = paramMyAcCusDebitNoteM.ExtraRemark2
                M_Row("ExtraRemark3") = paramMyAcCusDebitNoteM.ExtraRemark3
                M_Row("ExtraRemark4") = paramMyAcCusDebitNoteM.ExtraRemark4
                M_Row("DocumentNote") = paramMyAcCusDebitNoteM.DocumentNote
                ' IsCancel is written as given, so a header that arrives marked as cancelled is
                ' inserted that way.
                M_Row("IsCancel") = paramMyAcCusDebitNoteM.IsCancel
                M_Row("DocumentYourReference") = paramMyAcCusDebitNoteM.DocumentYourReference
                ' The ship-to block is copied field by field with no Nothing guard and no fallback
                ' to customer data.
                M_Row("ShipToRemark") = paramMyAcCusDebitNoteM.ShipToRemark
                M_Row("ShipToShipVia") = paramMyAcCusDebitNoteM.ShipToShipVia
                M_Row("ShipToAddress1") = paramMyAcCusDebitNoteM.ShipToAddress1
                M_Row("ShipToAddress2") = paramMyAcCusDebitNoteM.ShipToAddress2
                M_Row("ShipToAddress3") = paramMyAcCusDebitNoteM.ShipToAddress3
                M_Row("ShipToAddress4") = paramMyAcCusDebitNoteM.ShipToAddress4
                M_Row("ShipToPhone1") = paramMyAcCusDebitNoteM.ShipToPhone1
                M_Row("ShipToPhone2") = paramMyAcCusDebitNoteM.ShipToPhone2
                M_Row("ShipToFax") = paramMyAcCusDebitNoteM.ShipToFax
                M_Row("ShipToContact1") = paramMyAcCusDebitNoteM.ShipToContact1
                M_Row("ShipToContact2") = paramMyAcCusDebitNoteM.ShipToContact2
                M_Row("ShipToAttention") = paramMyAcCusDebitNoteM.ShipToAttention
                ' The header audit fields are written straight from the model. The line audit
                ' fields below instead pass through a Nothing-to-DBNull check.
                M_Row("CreateBy") = paramMyAcCusDebitNoteM.CreateBy
                M_Row("CreateDate") = paramMyAcCusDebitNoteM.CreateDate
                M_Row("EditBy") = paramMyAcCusDebitNoteM.EditBy
                M_Row("EditDate") = paramMyAcCusDebitNoteM.EditDate
                ' Stamp is copied as given. The method sets no stamp, user or date of its own on
                ' the header.
                M_Row("Stamp") = paramMyAcCusDebitNoteM.Stamp
                M_Row("AcCountryID") = paramMyAcCusDebitNoteM.AcCountryID
                M_Row("AcCompanyID") = paramMyAcCusDebitNoteM.AcCompanyID
                ' The GST flag and the GST-split totals are copied as given, and none of the
                ' with/without-GST pairs is checked against the others here.
                M_Row("IsEnableGST") = paramMyAcCusDebitNoteM.IsEnableGST
                M_Row("DocumentItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithGST
                M_Row("DocumentItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST
                M_Row("DocumentItemDiscountAmountWithGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithGST
                M_Row("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                M_Row("DocumentItemTotalPriceWithGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithGST
                M_Row("DocumentItemTotalPriceWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                M_Row("DocumentItemGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemGSTAmount
                M_Row("DocumentItemLocalGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemLocalGSTAmount
                M_Row("DocumentLocalItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotal
                M_Row("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST
                M_Row("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                M_Row("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                M_Row("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST

                ' The trade, discount and tax account numbers come from the header model; no
                ' account is chosen or defaulted in this method.
                M_Row("AccountNoTrade") = paramMyAcCusDebitNoteM.AccountNoTrade

                ' Department and job on the header are independent of the ones each line carries
                ' later, and the code does not copy one to the other.
                M_Row("AcAccountDepartmentID") = paramMyAcCusDebitNoteM.AcAccountDepartmentID
                M_Row("AcAccountJobID") = paramMyAcCusDebitNoteM.AcAccountJobID
                M_Row("AccountNoDiscount") = paramMyAcCusDebitNoteM.AccountNoDiscount
                M_Row("AccountNoTax") = paramMyAcCusDebitNoteM.AccountNoTax
                ' IsRoundCent is stored as a flag only. No cent rounding is applied here, and
                ' DocumentCentBalance above is stored as passed.
                M_Row("IsRoundCent") = paramMyAcCusDebitNoteM.IsRoundCent
                M_Row("ExportDeclarationNumber") = paramMyAcCusDebitNoteM.ExportDeclarationNumber
                ' The SVT and SLT flags are stored as given; this method computes no tax from
                ' them.
                M_Row("IsEnableSVT") = paramMyAcCusDebitNoteM.IsEnableSVT
                M_Row("IsEnableSLT") = paramMyAcCusDebitNoteM.IsEnableSLT
                M_Row("SSTExemptionCertNumber") = paramMyAcCusDebitNoteM.SSTExemptionCertNumber
                M_Row("AcShippingMethodID") = paramMyAcCusDebitNoteM.AcShippingMethodID
                ' From here on the header carries the e-invoice fields. Most are copied as given,
                ' and only the optional date fields get an explicit Is Nothing branch.
                M_Row("IsEnableEInvoiceMYS") = paramMyAcCusDebitNoteM.IsEnableEInvoiceMYS
                M_Row("AcEInvoiceDocumentFlowID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentFlowID
                M_Row("AcEInvoiceDocumentStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentStatusID
                M_Row("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' Nothing is written as DBNull.Value, which is how a DataRow holds SQL NULL. Every
                ' optional date below follows the same pattern.
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    M_Row("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    ' When a value is present, the nullable date is boxed as its underlying Date,
                    ' which is the form the column accepts.
                    M_Row("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                ' Each optional date is tested on its own, so a From can be set while its To is
                ' NULL, and no ordering between the two is checked.
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    M_Row("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    M_Row("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                ' The scheduled submit date is independent of the eligible window above; one may
                ' be NULL while the other is set.
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    M_Row("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    M_Row("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    M_Row("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    M_Row("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                ' Each date has its own If block, so adding a new optional date means adding
                ' another block of the same shape. A bare assignment would not turn Nothing into
                ' DBNull.
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    M_Row("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    M_Row("EInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    M_Row("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    M_Row("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                ' The reject window uses the same pair pattern as the submit window, with each
                ' bound NULL on its own when missing.
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    M_Row("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    M_Row("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    M_Row("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    M_Row("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                ' The cancel window also has its bounds tested separately; the pair is not
                ' compared.
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    M_Row("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    M_Row("EInvoiceEligibleCancelDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    M_Row("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    M_Row("EInvoiceEligibleCancelDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo
                End If
                ' The consolidation flag and the consolidated document number are stored without
                ' checking that they agree.
                M_Row("IsConsolidatedEInvoice") = paramMyAcCusDebitNoteM.IsConsolidatedEInvoice
                M_Row("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated
                ' The supplier and buyer registration names are plain copies. The code does not
                ' tie them to the customer record named by AcCustomerID.
                M_Row("EInvoiceRegName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegName_Supplier
                M_Row("EInvoiceRegName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegName_Buyer
                M_Row("EInvoiceRegTIN_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Supplier
                M_Row("EInvoiceRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Supplier
                M_Row("EInvoiceSupplierIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceSupplierIsMalaysian
                ' The registration type and all four per-type numbers after it are stored side by
                ' side. No number is cleared or chosen according to the type here.
                M_Row("EInvoiceSupplierRegType") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegType
                M_Row("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                M_Row("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                M_Row("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN
                M_Row("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                M_Row("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier
                M_Row("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                M_Row("EInvoiceRegEmail_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Supplier
                M_Row("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                M_Row("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                M_Row("EInvoiceRegTIN_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Buyer
                M_Row("EInvoiceRegNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Buyer
                M_Row("EInvoiceBuyerIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceBuyerIsMalaysian
                ' The buyer block follows the same rule: the type and all four numbers are copied
                ' independently of each other.
                M_Row("EInvoiceBuyerRegType") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegType
                M_Row("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                M_Row("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                M_Row("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN
                M_Row("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                M_Row("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer
                M_Row("EInvoiceRegEmail_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Buyer
                ' The address lines, postal zone and city are copied as text; state and country go
                ' in as the ID values held by the model, with no lookup.
                M_Row("EInvoiceAddressLine0_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Supplier
                M_Row("EInvoiceAddressLine1_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Supplier
                M_Row("EInvoiceAddressLine2_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Supplier
                M_Row("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier
                M_Row("EInvoiceAddressCityName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Supplier
                M_Row("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier
                M_Row("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier
                ' The buyer address mirrors the supplier address field for field and is not
                ' derived from the ship-to fields above.
                M_Row("EInvoiceAddressLine0_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Buyer
                M_Row("EInvoiceAddressLine1_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Buyer
                M_Row("EInvoiceAddressLine2_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Buyer
                M_Row("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer
                M_Row("EInvoiceAddressCityName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Buyer
                M_Row("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer
                M_Row("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer
                M_Row("EInvoiceRegContactNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier
                M_Row("EInvoiceRegContactNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer
                ' Version, document type and document number are copied as passed; this method
                ' issues no e-invoice number of its own.
                M_Row("EInvoiceVersion") = paramMyAcCusDebitNoteM.EInvoiceVersion
                M_Row("AcEInvoiceDocumentTypeID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentTypeID
                M_Row("EInvoiceDocumentNumber") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber
                ' The original validation UUID is stored as given; nothing here relates it to
                ' AcCusInvoiceMID.
                M_Row("EInvoiceValidationUUID_Original") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID_Original
                M_Row("EInvoiceCancelReason") = paramMyAcCusDebitNoteM.EInvoiceCancelReason
                ' EInvoiceDate and EInvoiceDateTime have no Is Nothing branch, unlike the billing
                ' period dates just below.
                M_Row("EInvoiceDate") = paramMyAcCusDebitNoteM.EInvoiceDate
                M_Row("EInvoiceDateTime") = paramMyAcCusDebitNoteM.EInvoiceDateTime
                M_Row("EInvoiceIssuerDigitalSignature") = paramMyAcCusDebitNoteM.EInvoiceIssuerDigitalSignature
                M_Row("AcEInvoiceCurrencyID") = paramMyAcCusDebitNoteM.AcEInvoiceCurrencyID
                M_Row("EInvoiceCurrencyRate") = paramMyAcCusDebitNoteM.EInvoiceCurrencyRate
                M_Row("AcEInvoiceBillingFrequencyID") = paramMyAcCusDebitNoteM.AcEInvoiceBillingFrequencyID
                ' The billing period start and end are tested separately, so either can be NULL on
                ' its own.
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    M_Row("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    M_Row("EInvoiceBillingPeriodStartDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    M_Row("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    M_Row("EInvoiceBillingPeriodEndDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate
                End If
                ' The document-level tax type and per-tax-type amounts are copied as given and are
                ' not summed from the lines' EInvoiceItemTaxAmount.
                M_Row("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                M_Row("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                M_Row("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                M_Row("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                M_Row("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals are stored as passed and are not checked against
                ' DocumentFinalAmount or the other document totals above.
                M_Row("EInvoiceTotalExcludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalExcludingTax
                M_Row("EInvoiceTotalIncludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalIncludingTax
                M_Row("EInvoiceTotalNetAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalNetAmount
                M_Row("EInvoiceTotalDiscountValue") = paramMyAcCusDebitNoteM.EInvoiceTotalDiscountValue
                M_Row("EInvoiceTotalFeeChargeAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount
                M_Row("EInvoiceTotalTaxAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalTaxAmount
                M_Row("EInvoiceTotalPayableAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalPayableAmount
                M_Row("EInvoiceRoundingAmount") = paramMyAcCusDebitNoteM.EInvoiceRoundingAmount
                ' Payment mode, bank account and terms are copied as given; EInvoicePaymentTerms
                ' is separate from AcTermID, and only AcTermID has a "CASH" fallback.
                M_Row("AcEInvoicePaymentModeID") = paramMyAcCusDebitNoteM.AcEInvoicePaymentModeID
                M_Row("EInvoiceSupplierBankAccountNumber") = paramMyAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber
                M_Row("EInvoicePaymentTerms") = paramMyAcCusDebitNoteM.EInvoicePaymentTerms
                M_Row("EInvoicePrePaymentAmount") = paramMyAcCusDebitNoteM.EInvoicePrePaymentAmount
                ' The prepayment date and prepayment date-time are separate optional columns, each
                ' NULL when its own property is Nothing.
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    M_Row("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    M_Row("EInvoicePrePaymentDate") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    M_Row("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    M_Row("EInvoicePrePaymentDateTime") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime
                End If
                M_Row("EInvoicePrePaymentReferenceNumber") = paramMyAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber
                M_Row("EInvoiceBillReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceBillReferenceNumber
                ' The two shipping flags are stored as given. The shipping-recipient fields below
                ' are written whichever way the flags are set.
                M_Row("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable
                M_Row("EInvoiceIsBillingSameAsShipping") = paramMyAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping
                M_Row("EInvoiceShippingRecipientName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientName
                M_Row("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0
                M_Row("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1
                M_Row("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2
                M_Row("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                M_Row("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName
                ' The recipient's state and country are stored as ID values, in the same way as
                ' the supplier and buyer addresses.
                M_Row("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                M_Row("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                M_Row("EInvoiceShippingRecipientTIN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientTIN
                M_Row("EInvoiceShippingRecipientRegNumber") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber
                M_Row("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                ' As with the supplier and buyer, the recipient's type and all four per-type
                ' numbers are stored without any selection by type.
                M_Row("EInvoiceShippingRecipientRegType") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegType
                M_Row("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                M_Row("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                M_Row("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                M_Row("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                ' The customs, incoterms and trade-agreement fields are plain copies with no
                ' Nothing branch.
                M_Row("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber
                M_Row("EInvoiceIncoterms") = paramMyAcCusDebitNoteM.EInvoiceIncoterms
                M_Row("EInvoiceFreeTradeAgreement") = paramMyAcCusDebitNoteM.EInvoiceFreeTradeAgreement
                M_Row("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                M_Row("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                ' The additional discount, additional fee and other-charge amounts are stored in
                ' their own columns and are not folded into any total by this method.
                M_Row("EInvoiceAdditionalDiscountAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount
                M_Row("EInvoiceAdditionalFeeAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalFeeAmount
                M_Row("EInvoiceOtherChargesIsEnabled") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled
                M_Row("EInvoiceOtherChargesAmount") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesAmount
                M_Row("EInvoiceOtherChargesReason") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesReason
                ' Submission and validation identifiers are copied from the model, so a note saved
                ' here carries whatever submission results the model already holds.
                M_Row("EInvoiceSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionUUID
                M_Row("EInvoiceValidationUUID") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID
                If paramMyAcCusDebitNoteM.EInvoiceValidationDateTime Is Nothing Then
                    M_Row("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    M_Row("EInvoiceValidationDateTime") = paramMyAcCusDebitNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    M_Row("EInvoiceValidationDate") = DBNull.Value
                Else
                    M_Row("EInvoiceValidationDate") = paramMyAcCusDebitNoteM.EInvoiceValidationDate
                End If
                M_Row("EInvoiceValidationLink") = paramMyAcCusDebitNoteM.EInvoiceValidationLink
                M_Row("EInvoiceSubmissionDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID
                M_Row("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                ' The rejected flag and its error code, message, target and details are copied
                ' independently; the code does not require the details when the flag is set.
                M_Row("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                M_Row("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                M_Row("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                M_Row("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                M_Row("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                ' The submission request and the response each have an optional date plus by and
                ' body fields, and only the dates go through a Nothing check.
                If paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    M_Row("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    M_Row("EInvoiceSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate
                End If
                M_Row("EInvoiceSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBy
                M_Row("EInvoiceSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    M_Row("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    M_Row("EInvoiceSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate
                End If
                M_Row("EInvoiceSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBy
                M_Row("EInvoiceSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBody
                ' The response error flag, HTTP status code and error details are stored as given,
                ' with no check that they are consistent.
                M_Row("EInvoiceSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseIsError
                M_Row("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                M_Row("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode
                M_Row("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                M_Row("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                M_Row("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails
                ' The get-submission block has the same layout as the submission block above:
                ' optional dates become NULL and everything else is copied as given.
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    M_Row("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    M_Row("EInvoiceGetSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If
                M_Row("EInvoiceGetSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy
                M_Row("EInvoiceGetSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    M_Row("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    M_Row("EInvoiceGetSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If
                M_Row("EInvoiceGetSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy
                M_Row("EInvoiceGetSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody
                M_Row("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError
                M_Row("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                M_Row("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                M_Row("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                M_Row("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                M_Row("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                ' The submission output UUID and document count are copied as given; the count is
                ' not compared with the number of lines.
                M_Row("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                M_Row("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    M_Row("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    M_Row("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                ' The overall status and the document-level output fields are plain copies of what
                ' the model holds.
                M_Row("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                M_Row("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                M_Row("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                M_Row("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                M_Row("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                M_Row("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                M_Row("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                M_Row("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                M_Row("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                M_Row("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                M_Row("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                ' The issued, received and validated date-times are each optional on their own.
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    M_Row("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    M_Row("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    M_Row("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    M_Row("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    M_Row("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    M_Row("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                ' The sales, discount, net and total from the submission output are stored as
                ' passed, separately from the document's own totals above.
                M_Row("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                M_Row("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                M_Row("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                M_Row("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                M_Row("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                ' The cancel and reject-request date-times of the output are each NULL when
                ' missing, independently of the status fields around them.
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    M_Row("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    M_Row("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    M_Row("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    M_Row("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                M_Row("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                M_Row("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                ' The cancel request and response follow the submission pattern: the optional
                ' dates have Nothing branches and the other fields are copied.
                If paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    M_Row("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    M_Row("EInvoiceCancelRequestDate") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate
                End If
                M_Row("EInvoiceCancelRequestBy") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBy
                M_Row("EInvoiceCancelRequestBody") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    M_Row("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    M_Row("EInvoiceCancelResponseDate") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate
                End If
                M_Row("EInvoiceCancelResponseBy") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBy
                M_Row("EInvoiceCancelResponseBody") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBody
                ' The cancel-response error fields mirror the submission and get-submission error
                ' fields and are stored without cross-checks.
                M_Row("EInvoiceCancelResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseIsError
                M_Row("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                M_Row("EInvoiceCancelResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorCode
                M_Row("EInvoiceCancelResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage
                M_Row("EInvoiceCancelResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget
                M_Row("EInvoiceCancelResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails
                ' Process stamp, name and by are copied as given; the start and end dates below
                ' are optional, and each may be NULL on its own.
                M_Row("EInvoiceProcessStamp") = paramMyAcCusDebitNoteM.EInvoiceProcessStamp
                M_Row("EInvoiceProcessName") = paramMyAcCusDebitNoteM.EInvoiceProcessName
                M_Row("EInvoiceProcessBy") = paramMyAcCusDebitNoteM.EInvoiceProcessBy
                If paramMyAcCusDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    M_Row("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    M_Row("EInvoiceProcessStartDate") = paramMyAcCusDebitNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    M_Row("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    M_Row("EInvoiceProcessEndDate") = paramMyAcCusDebitNoteM.EInvoiceProcessEndDate
                End If
                ' The process log and self-service URL are copied as text with no Nothing branch.
                M_Row("EInvoiceProcessLog") = paramMyAcCusDebitNoteM.EInvoiceProcessLog
                M_Row("EInvoiceSEPSelfServiceUrl") = paramMyAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl
                ' These are the last header fields; after them the row holds every column this
                ' method sets and is ready to be added to the table.
                M_Row("EInvoiceMatchType") = paramMyAcCusDebitNoteM.EInvoiceMatchType
                M_Row("EInvoiceMatchDocumentNo") = paramMyAcCusDebitNoteM.EInvoiceMatchDocumentNo
                M_Row("EInvoiceMatchReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceMatchReferenceNumber

                ' NewRow only creates a detached row. Update inserts it only after Rows.Add puts
                ' it in the table with state Added.
                M_DataTable.Rows.Add(M_Row)

                ' Adds one detail row per line, in list order. An empty list still saves the
                ' header, with no lines. Each line's AcCusDebitNoteMID is written as given and is
                ' not checked against the header's key here, so the caller must set it to match.
                For Each d1 In paramMyAcCusDebitNoteD
                    ' A fresh row is declared on each pass, so no value carries over from the
                    ' previous line.
                    Dim D_Row As DataRow
                    ' NewRow on the line table gives every column its default, DBNull, before the
                    ' assignments below.
                    D_Row = D_DataTable.NewRow
                    ' The line key also comes from the caller. If it is already taken, D_DA.Update
                    ' throws after the header has been written.
                    D_Row("AcCusDebitNoteDID") = d1.AcCusDebitNoteDID
                    ' The header key for the line is read from the line object, not from
                    ' paramMyAcCusDebitNoteM.
                    D_Row("AcCusDebitNoteMID") = d1.AcCusDebitNoteMID
                    ' ItemNo and ItemDisplaySeq come from the caller and are not renumbered here,
                    ' so two lines with the same values are both sent unless the database rejects
                    ' one.
                    D_Row("ItemNo") = d1.ItemNo
                    D_Row("ItemDisplaySeq") = d1.ItemDisplaySeq
                    ' The line's company is copied from the line itself, not from the header's
                    ' AcCompanyID, so the two can differ.
                    D_Row("AcCompanyID") = d1.AcCompanyID
                    D_Row("AcStockID") = d1.AcStockID
                    D_Row("AcStockUOMID") = d1.AcStockUOMID
                    ' Price, quantity and gross total are stored as given, and ItemGrossTotal is
                    ' not recomputed from them: quantity 3 at 10.00 with a gross of 25.00 is saved
                    ' as 25.00.
                    D_Row("ItemUnitPrice") = d1.ItemUnitPrice
                    D_Row("ItemQuantity") = d1.ItemQuantity
                    D_Row("ItemGrossTotal") = d1.ItemGrossTotal
                    ' A missing discount type is stored as NULL. The optional line fields below
                    ' use the same Nothing-to-DBNull pattern.
                    D_Row("ItemDiscountType") = If(d1.ItemDiscountType Is Nothing, DBNull.Value, d1.ItemDiscountType)
                    ' The discount amount and total price are copied as given. ItemTotalPrice is
                    ' not computed as gross minus discount in this method.
                    D_Row("ItemDiscountAmount") = d1.ItemDiscountAmount
                    D_Row("ItemTotalPrice") = d1.ItemTotalPrice
                    ' Each line keeps its own currency rate, copied from the line and not from the
                    ' header's CurrencyRate.
                    D_Row("ItemCurrencyRate") = d1.ItemCurrencyRate

                    ' The local amounts are stored as passed and are not derived from
                    ' ItemCurrencyRate here.
                    D_Row("ItemLocalGrossTotal") = d1.ItemLocalGrossTotal
                    D_Row("ItemLocalDiscountAmount") = d1.ItemLocalDiscountAmount
                    D_Row("ItemLocalTotalPrice") = d1.ItemLocalTotalPrice

                    ' The first two remarks become NULL when Nothing; an empty string is not
                    ' Nothing and is stored as empty text.
                    D_Row("ItemRemark1") = If(d1.ItemRemark1 Is Nothing, DBNull.Value, d1.ItemRemark1)
                    D_Row("ItemRemark2") = If(d1.ItemRemark2 Is Nothing, DBNull.Value, d1.ItemRemark2)
                    ' The match flag and match fields are copied independently. MatchType and
                    ' MatchDocumentNo may be NULL while MatchIsActive is set, and MatchItemNo has
                    ' no Nothing check.
                    D_Row("MatchIsActive") = d1.MatchIsActive
                    D_Row("MatchType") = If(d1.MatchType Is Nothing, DBNull.Value, d1.MatchType)
                    D_Row("MatchDocumentNo") = If(d1.MatchDocumentNo Is Nothing, DBNull.Value, d1.MatchDocumentNo)
                    D_Row("MatchItemNo") = d1.MatchItemNo
                    ' The audit fields on each line are optional, so Nothing becomes NULL instead
                    ' of being written as a value.
                    D_Row("CreateBy") = If(d1.CreateBy Is Nothing, DBNull.Value, d1.CreateBy)
                    D_Row("CreateDate") = If(d1.CreateDate Is Nothing, DBNull.Value, d1.CreateDate)
                    D_Row("EditBy") = If(d1.EditBy Is Nothing, DBNull.Value, d1.EditBy)
                    D_Row("EditDate") = If(d1.EditDate Is Nothing, DBNull.Value, d1.EditDate)
                    ' Stamp is the only line audit field copied without a Nothing check.
                    D_Row("Stamp") = d1.Stamp
                    ' A line with no tax code gets NULL for AcTaxID, and the GST flags and amounts
                    ' after it are still written from the line as given.
                    D_Row("AcTaxID") = If(d1.AcTaxID Is Nothing, DBNull.Value, d1.AcTaxID)
                    D_Row("ItemIsGSTInclusive") = d1.ItemIsGSTInclusive
                    D_Row("ItemIsCapitalGoods") = d1.ItemIsCapitalGoods
                    ' The GST percent and the with/without-GST prices and totals are not
                    ' recomputed from each other. A percent of 6 with prices of 106.00 and 100.00
                    ' ends up stored because the caller supplied all three.
                    D_Row("ItemGSTPercent") = d1.ItemGSTPercent
                    D_Row("ItemUnitPriceInput") = d1.ItemUnitPriceInput
                    D_Row("ItemUnitPriceWithGST") = d1.ItemUnitPriceWithGST
                    D_Row("ItemUnitPriceWithoutGST") = d1.ItemUnitPriceWithoutGST
                    D_Row("ItemGrossTotalWithGST") = d1.ItemGrossTotalWithGST
                    D_Row("ItemGrossTotalWithoutGST") = d1.ItemGrossTotalWithoutGST
                    D_Row("ItemDiscountAmountWithGST") = d1.ItemDiscountAmountWithGST
                    D_Row("ItemDiscountAmountWithoutGST") = d1.ItemDiscountAmountWithoutGST
                    D_Row("ItemTotalPriceWithGST") = d1.ItemTotalPriceWithGST
                    D_Row("ItemTotalPriceWithoutGST") = d1.ItemTotalPriceWithoutGST
                    D_Row("ItemGSTAmount") = d1.ItemGSTAmount
                    ' The GST amount and its local form are stored as passed; neither is derived
                    ' from ItemGSTPercent or ItemCurrencyRate here.
                    D_Row("ItemLocalGSTAmount") = d1.ItemLocalGSTAmount

                    ' The local with/without-GST figures are copied as given, in the same way as
                    ' the foreign-currency ones above.
                    D_Row("ItemLocalGrossTotalWithGST") = d1.ItemLocalGrossTotalWithGST
                    D_Row("ItemLocalGrossTotalWithoutGST") = d1.ItemLocalGrossTotalWithoutGST
                    D_Row("ItemLocalDiscountAmountWithGST") = d1.ItemLocalDiscountAmountWithGST
                    D_Row("ItemLocalDiscountAmountWithoutGST") = d1.ItemLocalDiscountAmountWithoutGST
                    D_Row("ItemLocalTotalPriceWithGST") = d1.ItemLocalTotalPriceWithGST
                    D_Row("ItemLocalTotalPriceWithoutGST") = d1.ItemLocalTotalPriceWithoutGST

                    ' The item and GST account numbers come from each line, and nothing falls back
                    ' to the header's account numbers.
                    D_Row("AccountNoItem") = d1.AccountNoItem
                    D_Row("AccountNoGST") = d1.AccountNoGST

                    ' Department and job come from each line, so they may differ from the header's
                    ' AcAccountDepartmentID and AcAccountJobID.
                    D_Row("AcAccountDepartmentID") = d1.AcAccountDepartmentID
                    D_Row("AcAccountJobID") = d1.AcAccountJobID
                    ' The tariff, barcode and third remark each become NULL when Nothing.
                    D_Row("AcTariffID") = If(d1.AcTariffID Is Nothing, DBNull.Value, d1.AcTariffID)
                    D_Row("StockBarcode") = If(d1.StockBarcode Is Nothing, DBNull.Value, d1.StockBarcode)
                    D_Row("ItemRemark3") = If(d1.ItemRemark3 Is Nothing, DBNull.Value, d1.ItemRemark3)

                    ' The e-invoice line fields start here. Classification, exemption details,
                    ' measurement, tariff code and origin country are NULL when Nothing, while the
                    ' numeric e-invoice fields are copied directly.
                    D_Row("AcEInvoiceItemClassificationID") = If(d1.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, d1.AcEInvoiceItemClassificationID)
                    D_Row("EInvoiceItemDescription") = d1.EInvoiceItemDescription
                    D_Row("EInvoiceItemUnitPrice") = d1.EInvoiceItemUnitPrice
                    D_Row("AcEInvoiceItemTaxTypeID") = d1.AcEInvoiceItemTaxTypeID
                    D_Row("EInvoiceItemTaxRate") = d1.EInvoiceItemTaxRate
                    ' The line tax amount is stored as given and is not computed from
                    ' EInvoiceItemTaxRate and the subtotal.
                    D_Row("EInvoiceItemTaxAmount") = d1.EInvoiceItemTaxAmount
                    D_Row("EInvoiceItemTaxExemptionDetails") = If(d1.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, d1.EInvoiceItemTaxExemptionDetails)
                    D_Row("EInvoiceItemAmountExemptedFromTax") = d1.EInvoiceItemAmountExemptedFromTax
                    D_Row("EInvoiceItemSubTotal") = d1.EInvoiceItemSubTotal
                    D_Row("EInvoiceItemTotalExcludingTax") = d1.EInvoiceItemTotalExcludingTax
                    ' The e-invoice quantity is stored separately from ItemQuantity and is not
                    ' compared with it.
                    D_Row("EInvoiceItemQuantity") = d1.EInvoiceItemQuantity
                    D_Row("EInvoiceItemMeasurement") = If(d1.EInvoiceItemMeasurement Is Nothing, DBNull.Value, d1.EInvoiceItemMeasurement)
                    ' The discount and fee-charge rates and amounts are each copied as given, and
                    ' no amount is derived from its rate.
                    D_Row("EInvoiceItemDiscountRate") = d1.EInvoiceItemDiscountRate
                    D_Row("EInvoiceItemDiscountAmount") = d1.EInvoiceItemDiscountAmount
                    D_Row("EInvoiceItemFeeChargeRate") = d1.EInvoiceItemFeeChargeRate
                    D_Row("EInvoiceItemFeeChargeAmount") = d1.EInvoiceItemFeeChargeAmount
                    D_Row("EInvoiceItemProductTariffCode") = If(d1.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, d1.EInvoiceItemProductTariffCode)
                    D_Row("AcEInvoiceItemOriginCountryID") = If(d1.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, d1.AcEInvoiceItemOriginCountryID)

                    ' Without this Add the line row stays detached and Update skips it.
                    D_DataTable.Rows.Add(D_Row)
                Next

                ' The header is written before the lines, so any line that refers to the header
                ' key reaches the database after the header row exists. Both Update calls share
                ' one transaction. If the line insert throws, the transaction is rolled back when
                ' disposed, so the header row is not kept and the method returns False.
                SQLDBConn.Open()
                ' BeginTransaction needs the connection opened just above. While the transaction
                ' is pending, any command run on this connection must carry it in its Transaction
                ' property, which is why each command below is given SQLTrans before it runs.
                Using SQLTrans As SqlTransaction = SQLDBConn.BeginTransaction()
                    ' The select command is given the transaction before GetInsertCommand because
                    ' the builder executes this SELECT to read column and key metadata while
                    ' generating the INSERT. Without the transaction set, that execution throws on
                    ' a connection with a pending transaction.
                    M_DA.SelectCommand.Transaction = SQLTrans
                    ' The line select needs the transaction for the same reason: D_CB runs it when
                    ' GetInsertCommand is called for the lines.
                    D_DA.SelectCommand.Transaction = SQLTrans
                    ' Taking the generated INSERT and assigning it as InsertCommand gives a
                    ' command object whose Transaction can be set. Update uses InsertCommand for
                    ' rows in the Added state.
                    M_DA.InsertCommand = M_CB.GetInsertCommand()
                    M_DA.InsertCommand.Transaction = SQLTrans
                    ' The line INSERT is prepared the same way and must also get SQLTrans before
                    ' D_DA.Update runs.
                    D_DA.InsertCommand = D_CB.GetInsertCommand()
                    D_DA.InsertCommand.Transaction = SQLTrans
                    ' Inserts the single added header row. By default Update then accepts the
                    ' row's changes, so calling Update again on this table would send nothing.
                    M_DA.Update(M_DataTable)
                    ' All line rows go through one Update call, which sends one INSERT per added row
                    ' and stops at the first one that fails. The rows sent before that failure are
                    ' rolled back with the header.
                    D_DA.Update(D_DataTable)
                    ' Commit makes both inserts permanent. If it throws, control goes to the Catch
                    ' and returns False; after a successful Commit, disposing the transaction
                    ' changes nothing.
                    SQLTrans.Commit()
                End Using
            End Using

            ' Reached only after both Update calls return without an exception.
            results = True

        Catch ex As Exception
            ' Only the message reaches the caller; the exception's type and stack trace are not
            ' passed on.
            paramError = ex.Message
            ' False is assigned explicitly so the failure result does not depend on the value
            ' results held when the exception was raised.
            results = False
        End Try

        ' This is the single exit for both paths, so the caller should read paramError only when
        ' the return value is False.
        Return results
    End Function

End Class

' Writes one customer invoice into the AcCusInvoiceM and AcCusInvoiceD tables as new rows: one
' header row plus one row per detail line. DoSaveToDatabase first loads an empty schema for each
' table through a SqlDataAdapter paired with a SqlCommandBuilder. It then copies the header model
' and each line model field by field into new DataRows. Only after that does it open the
' connection and push the header table, then the detail table, inside a single SqlTransaction. A
' few fields are defaulted on the way (term, salesman), and unset optional values become DBNull.
' The function returns True only after commit; any exception puts its message in paramError and
' returns False.
Imports System.Data.SqlClient
Imports SmartAccLibrary.ExcelFile
Imports System.IO
Imports DevExpress.XtraEditors.Filtering.Templates
Imports DevExpress.Utils.Drawing.Helpers
Imports DevExpress.XtraRichEdit.Model
Imports Newtonsoft.Json
Imports DevExpress.XtraEditors.DXErrorProvider.ProviderBehavior
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Drawing
Imports SmartAccLibrary.SmartSFTP
Imports DevExpress.ClipboardSource.SpreadsheetML
Imports System.Security.Cryptography
Imports SmartAccLibrary.SmartEInvoiceAPI
Imports SmartEInvoiceRestClient
Imports System.Data.Common
Imports SmartAccLibrary.FixedFunctions
Imports DevExpress.XtraPrinting
Imports DevExpress.Data.Helpers
Imports DevExpress.ClipboardSource.SpreadsheetML.XlsClipboardFormat
Imports System.Web
Imports System.Runtime.InteropServices
Imports DevExpress.XtraEditors.DXErrorProvider
Imports LazopSdk
Imports System.Net.Mail
Imports Newtonsoft.Json.Linq
Imports BoostApiSDK
Imports System.Data.SqlTypes
Imports System.Web.UI
Imports SmartAccLibrary.SmartAccEngine
Imports SmartGrabMartIntegration
Imports SmartGrabFoodIntegration
Imports ComponentPro.Compression.Zip

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

#Region "DoImportSales"

    ''' <summary>
    ''' Saves one invoice header and its lines, and reports the outcome through the return value. On
    ''' failure paramError receives the exception message; on success it is left as the caller
    ''' passed it. The header and detail models are only read here, even though they are passed
    ''' ByRef. Keys such as AcCusInvoiceMID and AcCusInvoiceDID come from the caller, so they must
    ''' be set and unique before this runs. A clash surfaces as an exception from Update and ends in
    ''' False.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As SmartAcc.DynaMod.Models.AcCusInvoiceM, ByRef paramMyAcCusInvoiceD As List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD), ByRef paramError As String, ByRef paramAcCusInvoiceMFromExcel As DataTable) As Boolean

        ' Assigning the function name sets the value returned when the method ends without a later
        ' assignment. The result is therefore failure until the success line after the commit is
        ' reached.
        DoSaveToDatabase = False

        Try

            ' The condition 1 = 2 is never true, so the query returns no rows but still carries
            ' the full column list. Fill uses it to build an empty DataTable whose columns match
            ' the table. The command builder uses the same text to generate its INSERT. Every
            ' column name assigned below must exist in that result, or the DataRow indexer throws
            ' and the save fails.
            Dim strSelectCmdAcCusInvoiceM As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            ' Same empty-schema query for the detail table. Both adapters are bound to the one
            ' connection created next, so their inserts can share a transaction.
            Dim strSelectCmdAcCusInvoiceD As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"

            ' The connection is left closed for Fill, which opens it and closes it again itself.
            ' It is opened before the two Update calls so that both run in one transaction.
            ' End Using disposes it on both the normal path and the exception path.
            Using cn As New SqlConnection(myDBConnection.DBConnectionString)

                ' Each command builder attaches to its adapter and supplies the INSERT command
                ' that Update runs for rows in the Added state. Every row written by this method
                ' is new, so only inserts are ever issued.
                Dim myDataAdapterAcCusInvoiceM As New SqlDataAdapter(strSelectCmdAcCusInvoiceM, cn)
                Dim myCommandBuilderAcCusInvoiceM As New SqlCommandBuilder(myDataAdapterAcCusInvoiceM)

                Dim myDataAdapterAcCusInvoiceD As New SqlDataAdapter(strSelectCmdAcCusInvoiceD, cn)
                Dim myCommandBuilderAcCusInvoiceD As New SqlCommandBuilder(myDataAdapterAcCusInvoiceD)

                ' Filling from the empty result adds the table's columns with their data types.
                ' Values assigned below are converted to those types as they are set. A value that
                ' cannot be converted throws at that moment, before any write to the database is
                ' attempted.
                Dim myDataTableAcCusInvoiceM As New DataTable("AcCusInvoiceM")
                myDataAdapterAcCusInvoiceM.Fill(myDataTableAcCusInvoiceM)

                Dim myDataTableAcCusInvoiceD As New DataTable("AcCusInvoiceD")
                myDataAdapterAcCusInvoiceD.Fill(myDataTableAcCusInvoiceD)

                ' NewRow gives a detached row shaped like the table. It only becomes part of the
                ' table, and so part of the insert, when Rows.Add runs after all its fields are
                ' set.
                Dim myDataRowM As DataRow = myDataTableAcCusInvoiceM.NewRow

                ' The header key is taken straight from the model rather than generated here. Each
                ' detail row below carries its own AcCusInvoiceMID from its line model, and this
                ' method does not compare the two. The caller must keep the line models pointing
                ' at this header's key.
                myDataRowM("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                myDataRowM("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                myDataRowM("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                myDataRowM("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                ' An empty or missing term falls back to CASH. For example, AcTermID = "" or
                ' Nothing stores CASH, while AcTermID = "C30" is stored unchanged as C30.
                myDataRowM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcTermID), "CASH", paramMyAcCusInvoiceM.AcTermID)
                ' Salesman follows the same rule with NA as the fallback. The detail loop applies
                ' this rule again as its last step, so a line without its own salesman ends up
                ' with exactly the value stored on the header here.
                myDataRowM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID)
                ' Document totals are copied as the model holds them and are not recomputed from
                ' the detail lines. Keeping the header totals consistent with the sum of the lines
                ' is left to whoever built the models.
                myDataRowM("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                myDataRowM("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                myDataRowM("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                myDataRowM("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                myDataRowM("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                myDataRowM("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                myDataRowM("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                myDataRowM("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                ' Currency code and rate are stored beside local-currency totals that are also
                ' copied, not derived from the rate. A rate of 4.5 with an item total of 100 does
                ' not make this method write 450; it writes whatever DocumentLocalItemTotalPrice
                ' already holds.
                myDataRowM("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                myDataRowM("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                myDataRowM("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                myDataRowM("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                myDataRowM("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                myDataRowM("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                myDataRowM("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                ' References, remarks and the note are copied without a null guard. Unlike the
                ' optional dates further down, whatever the model holds is placed in the row as
                ' is.
                myDataRowM("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                myDataRowM("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                myDataRowM("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                myDataRowM("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                myDataRowM("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                myDataRowM("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                myDataRowM("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                ' IsCancel is written as given. This method has no branch on it, so a cancelled
                ' document is inserted the same way as any other.
                myDataRowM("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                myDataRowM("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                ' Ship-to text fields are plain copies with no defaulting, trimming or length
                ' handling here. Text longer than the column allows is rejected either on
                ' assignment or by the insert, and either way the method ends in the Catch.
                myDataRowM("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                myDataRowM("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                myDataRowM("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                myDataRowM("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                myDataRowM("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                myDataRowM("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                myDataRowM("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                myDataRowM("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                myDataRowM("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                myDataRowM("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                myDataRowM("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                myDataRowM("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                ' Audit fields come from the model. This method does not stamp the current time or
                ' user, so CreateDate, EditDate and the user fields are whatever the caller set.
                myDataRowM("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                myDataRowM("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                myDataRowM("EditBy") = paramMyAcCusInvoiceM.EditBy
                myDataRowM("EditDate") = paramMyAcCusInvoiceM.EditDate
                myDataRowM("Stamp") = paramMyAcCusInvoiceM.Stamp
                myDataRowM("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID

                ' Company and GST block: each total appears with-GST, without-GST and in local
                ' currency. All variants are copied as supplied; none is split or converted from
                ' another here.
                myDataRowM("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                myDataRowM("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                myDataRowM("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                myDataRowM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                myDataRowM("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                myDataRowM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                myDataRowM("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                myDataRowM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                myDataRowM("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                myDataRowM("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                myDataRowM("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                myDataRowM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                myDataRowM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                myDataRowM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                myDataRowM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                ' Header posting accounts, department and job come from the header model. Each
                ' detail row later takes its own AccountNoItem, department and job from its line
                ' model, so the two levels can hold different values.
                myDataRowM("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                myDataRowM("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                myDataRowM("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID
                myDataRowM("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                myDataRowM("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax
                myDataRowM("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                ' The linked sales order ID and the cent-rounding flag are stored as given. No
                ' lookup of the sales order and no rounding of amounts happens in this method.
                myDataRowM("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                myDataRowM("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent

                ' Export declaration number and the sub-company import fields are copied directly.
                ' The action date is optional and uses the null guard on the next line.
                myDataRowM("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber
                myDataRowM("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                myDataRowM("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' Optional-date pattern used throughout the header. When the model field is
                ' Nothing, the column is set to DBNull.Value so the insert writes SQL NULL;
                ' otherwise the date itself is stored. Each later single-line If ... Then ... Else
                ' follows the same rule for its own column.
                If (paramMyAcCusInvoiceM.SubCompanyActionDate Is Nothing) Then myDataRowM("SubCompanyActionDate") = DBNull.Value Else myDataRowM("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate

                ' SVT and SLT flags, the exemption certificate number and the shipping method are
                ' copied unchanged.
                myDataRowM("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                myDataRowM("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                myDataRowM("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                myDataRowM("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID


                ' E-invoice flow, status and overall status IDs are copied as the caller set them.
                ' The new row starts in whatever e-invoice state the model was prepared with; no
                ' status is assigned here.
                myDataRowM("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                myDataRowM("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                myDataRowM("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                myDataRowM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID


                ' Eligibility windows for consolidated submission, individual submission, reject
                ' requests and cancellation are each optional. Every bound is handled on its own,
                ' so a From can be stored while its matching To is NULL.
                If (paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing) Then myDataRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value Else myDataRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                If (paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing) Then myDataRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value Else myDataRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                If (paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing) Then myDataRowM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value Else myDataRowM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                If (paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing) Then myDataRowM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value Else myDataRowM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                If (paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing) Then myDataRowM("EInvoiceEligibleSubmitDateTo") = DBNull.Value Else myDataRowM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                If (paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing) Then myDataRowM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value Else myDataRowM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                If (paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing) Then myDataRowM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value Else myDataRowM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                If (paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing) Then myDataRowM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value Else myDataRowM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                If (paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing) Then myDataRowM("EInvoiceEligibleCancelDateFrom") = DBNull.Value Else myDataRowM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                If (paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing) Then myDataRowM("EInvoiceEligibleCancelDateTo") = DBNull.Value Else myDataRowM("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo

                ' Consolidation flag and consolidated document number, followed by the registered
                ' names of supplier and buyer. All are copied without null guards.
                myDataRowM("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                myDataRowM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                myDataRowM("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                myDataRowM("EInvoiceRegName_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegName_Buyer
                ' Supplier registration: TIN, registration number, nationality flag and
                ' registration type, followed by one number column per identity kind.
                myDataRowM("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                myDataRowM("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                myDataRowM("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                myDataRowM("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType

                ' All four identity-number columns are written whatever the registration type
                ' holds. The type does not select which one is kept; each column simply receives
                ' its model value.
                myDataRowM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                myDataRowM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                myDataRowM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                myDataRowM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY

                ' Supplier SST number, tourism tax registration, email, MSIC ID and business
                ' activity description complete the supplier registration set.
                myDataRowM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                myDataRowM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                myDataRowM("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier
                myDataRowM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier

                myDataRowM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                ' Buyer registration mirrors the supplier fields above. The exceptions are tourism
                ' tax, MSIC and business activity, which are only set for the supplier.
                myDataRowM("EInvoiceRegTIN_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Buyer
                myDataRowM("EInvoiceRegNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Buyer
                myDataRowM("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                myDataRowM("EInvoiceBuyerRegType") = paramMyAcCusInvoiceM.EInvoiceBuyerRegType

                myDataRowM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                myDataRowM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                myDataRowM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                myDataRowM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY

                myDataRowM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer
                myDataRowM("EInvoiceRegEmail_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Buyer
                ' Supplier address uses three lines plus postal zone, city, state ID and country
                ' ID. The buyer address that follows uses the same seven columns with the _Buyer
                ' suffix.
                myDataRowM("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                myDataRowM("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                myDataRowM("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                myDataRowM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                myDataRowM("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                myDataRowM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                myDataRowM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier

                myDataRowM("EInvoiceAddressLine0_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Buyer
                myDataRowM("EInvoiceAddressLine1_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Buyer
                myDataRowM("EInvoiceAddressLine2_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Buyer
                myDataRowM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer
                myDataRowM("EInvoiceAddressCityName_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Buyer
                myDataRowM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer
                myDataRowM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer

                ' Contact numbers for both parties are copied as given.
                myDataRowM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                myDataRowM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Buyer

                ' Document identity for e-invoicing: version, type, number, the _Original
                ' validation UUID and the cancel reason. These are followed by the e-invoice date
                ' and date-time, which are assigned directly rather than through the optional-date
                ' guard.
                myDataRowM("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                myDataRowM("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                myDataRowM("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                myDataRowM("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                myDataRowM("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                myDataRowM("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                myDataRowM("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime

                ' The issuer signature value is stored exactly as the model holds it. It is not
                ' generated or checked here.
                myDataRowM("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature


                ' E-invoice currency and rate are separate columns from AcCurrencyID and
                ' CurrencyRate above, and are not derived from them in this method.
                myDataRowM("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                myDataRowM("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate

                ' Billing frequency, then an optional billing period. Start and end dates are
                ' guarded independently, so one can be NULL while the other is set.
                myDataRowM("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID
                If (paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing) Then myDataRowM("EInvoiceBillingPeriodStartDate") = DBNull.Value Else myDataRowM("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                If (paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing) Then myDataRowM("EInvoiceBillingPeriodEndDate") = DBNull.Value Else myDataRowM("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                ' Document-level tax breakdown and totals are copied as computed by the caller.
                ' There is no check here that total excluding tax plus tax matches total including
                ' tax.
                myDataRowM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                myDataRowM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                myDataRowM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                myDataRowM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                myDataRowM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                myDataRowM("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                myDataRowM("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                myDataRowM("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                myDataRowM("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                myDataRowM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                myDataRowM("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                myDataRowM("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                myDataRowM("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount

                ' Payment mode, supplier bank account, payment terms and prepayment amount. The
                ' two prepayment timestamps that follow are optional.
                myDataRowM("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                myDataRowM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                myDataRowM("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                myDataRowM("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount
                If (paramMyAcCusInvoiceM.EInvoicePrePaymentDate Is Nothing) Then myDataRowM("EInvoicePrePaymentDate") = DBNull.Value Else myDataRowM("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                If (paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime Is Nothing) Then myDataRowM("EInvoicePrePaymentDateTime") = DBNull.Value Else myDataRowM("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                ' Prepayment and bill reference numbers are copied without null guards.
                myDataRowM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                myDataRowM("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber

                ' Shipping recipient: two applicability flags, then name, address, TIN and
                ' registration number. The address columns are written whatever the flags hold;
                ' the flags do not gate them.
                myDataRowM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                myDataRowM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                myDataRowM("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                myDataRowM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                myDataRowM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                myDataRowM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                myDataRowM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                myDataRowM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                myDataRowM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                myDataRowM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                myDataRowM("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                myDataRowM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber

                ' Recipient nationality, registration type and the four identity-number columns
                ' follow the same layout as the supplier and buyer blocks.
                myDataRowM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                myDataRowM("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                myDataRowM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                myDataRowM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                myDataRowM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                myDataRowM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY

                ' Customs form references, incoterms, free trade agreement, exporter
                ' authorisation, and the additional discount and fee amounts, all copied as given.
                myDataRowM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                myDataRowM("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                myDataRowM("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                myDataRowM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                myDataRowM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                myDataRowM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                myDataRowM("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                ' The other-charges flag, amount and reason are stored side by side. The amount is
                ' saved whether or not the flag is set.
                myDataRowM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                myDataRowM("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                myDataRowM("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason

                ' Submission and validation UUIDs, with the validation date-time and date guarded
                ' as optional, then the validation link and submitted-document identifiers.
                myDataRowM("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID
                myDataRowM("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                If (paramMyAcCusInvoiceM.EInvoiceValidationDateTime Is Nothing) Then myDataRowM("EInvoiceValidationDateTime") = DBNull.Value Else myDataRowM("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                If (paramMyAcCusInvoiceM.EInvoiceValidationDate Is Nothing) Then myDataRowM("EInvoiceValidationDate") = DBNull.Value Else myDataRowM("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                myDataRowM("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink
                myDataRowM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                myDataRowM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber


                ' Rejection fields for the submitted document: flag, error code, message, target
                ' and details.
                myDataRowM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                myDataRowM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                myDataRowM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                myDataRowM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                myDataRowM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails

                ' Log of the submission call: request date, user and body, then response date,
                ' user, body, error flag, HTTP status code and error fields. Of these, only the
                ' two dates are null-guarded.
                If (paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate Is Nothing) Then myDataRowM("EInvoiceSubmissionRequestDate") = DBNull.Value Else myDataRowM("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                myDataRowM("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                myDataRowM("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody
                If (paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate Is Nothing) Then myDataRowM("EInvoiceSubmissionResponseDate") = DBNull.Value Else myDataRowM("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                myDataRowM("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                myDataRowM("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                myDataRowM("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                myDataRowM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                myDataRowM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                myDataRowM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                myDataRowM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                myDataRowM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails
                ' Log of the get-submission request: optional date, then user and body.
                If (paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing) Then myDataRowM("EInvoiceGetSubmissionRequestDate") = DBNull.Value Else myDataRowM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                myDataRowM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                myDataRowM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody

                ' Get-submission response log, shaped like the submission response: optional date,
                ' user, body, error flag, status code and error fields.
                If (paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing) Then myDataRowM("EInvoiceGetSubmissionResponseDate") = DBNull.Value Else myDataRowM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                myDataRowM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                myDataRowM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                myDataRowM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                myDataRowM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                myDataRowM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                myDataRowM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                myDataRowM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                myDataRowM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails

                ' Output read back from the get-submission call: submission UUID, document count,
                ' optional received time, overall status and the per-document identifiers and type
                ' names.
                myDataRowM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                myDataRowM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If (paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing) Then myDataRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value Else myDataRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                myDataRowM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                myDataRowM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                myDataRowM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                myDataRowM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                myDataRowM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                myDataRowM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                myDataRowM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName

                ' Issuer and receiver identifiers and names from that output are copied without
                ' null guards.
                myDataRowM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                myDataRowM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                myDataRowM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                myDataRowM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                ' Issued, received and validated timestamps of the document are each optional and
                ' each guarded on its own.
                If (paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing) Then myDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value Else myDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                If (paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing) Then myDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value Else myDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                If (paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing) Then myDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value Else myDataRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated

                ' Totals and status reported back for the document are stored as returned,
                ' alongside this invoice's own totals, and are not compared with them here.
                myDataRowM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                myDataRowM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                myDataRowM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                myDataRowM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                myDataRowM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus

                ' Cancel and reject-request timestamps from the output are optional. They are
                ' followed by the status reason and the creating user ID.
                If (paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing) Then myDataRowM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value Else myDataRowM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                If (paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing) Then myDataRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value Else myDataRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                myDataRowM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                myDataRowM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                ' Cancel call log, using the same layout as the submission log: optional request
                ' date, user, body, optional response date, then response body and error fields.
                If (paramMyAcCusInvoiceM.EInvoiceCancelRequestDate Is Nothing) Then myDataRowM("EInvoiceCancelRequestDate") = DBNull.Value Else myDataRowM("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                myDataRowM("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                myDataRowM("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody
                If (paramMyAcCusInvoiceM.EInvoiceCancelResponseDate Is Nothing) Then myDataRowM("EInvoiceCancelResponseDate") = DBNull.Value Else myDataRowM("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                myDataRowM("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                myDataRowM("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                myDataRowM("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                myDataRowM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                myDataRowM("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                myDataRowM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                myDataRowM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                myDataRowM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails

                ' Process tracking: stamp, name and user, optional start and end dates, and the
                ' process log text.
                myDataRowM("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                myDataRowM("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                myDataRowM("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If (paramMyAcCusInvoiceM.EInvoiceProcessStartDate Is Nothing) Then myDataRowM("EInvoiceProcessStartDate") = DBNull.Value Else myDataRowM("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                If (paramMyAcCusInvoiceM.EInvoiceProcessEndDate Is Nothing) Then myDataRowM("EInvoiceProcessEndDate") = DBNull.Value Else myDataRowM("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                myDataRowM("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog

                ' Self-service URL and the match type, document number and reference are copied
                ' directly as the last header fields.
                myDataRowM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl

                myDataRowM("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                myDataRowM("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                myDataRowM("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber

                ' Rows.Add puts the header row in the Added state. Because the table was filled
                ' empty, this is its only row, and Update will issue exactly one INSERT into
                ' AcCusInvoiceM.
                myDataTableAcCusInvoiceM.Rows.Add(myDataRowM)

                ' One detail row per line model, in list order. An empty list adds no rows and the
                ' header is saved alone. A list that is Nothing makes For Each throw before the
                ' connection is opened, so nothing is written.
                For Each myDetail As SmartAcc.DynaMod.Models.AcCusInvoiceD In paramMyAcCusInvoiceD

                    ' A fresh detached row for each line, shaped by the detail table filled
                    ' earlier.
                    Dim myDataRowD As DataRow = myDataTableAcCusInvoiceD.NewRow

                    ' Line key and parent key come from each line model. ItemNo and ItemDisplaySeq
                    ' are copied, not numbered here, so their order and uniqueness depend on the
                    ' caller.
                    myDataRowD("AcCusInvoiceDID") = myDetail.AcCusInvoiceDID
                    myDataRowD("AcCusInvoiceMID") = myDetail.AcCusInvoiceMID
                    myDataRowD("ItemNo") = myDetail.ItemNo
                    myDataRowD("ItemDisplaySeq") = myDetail.ItemDisplaySeq
                    myDataRowD("AcCompanyID") = myDetail.AcCompanyID
                    myDataRowD("AcStockID") = myDetail.AcStockID
                    myDataRowD("AcStockUOMID") = myDetail.AcStockUOMID
                    ' Price, quantity and gross total are copied, not recomputed. A line with unit
                    ' price 10 and quantity 3 is stored with whatever ItemGrossTotal the model
                    ' holds, which need not be 30.
                    myDataRowD("ItemUnitPrice") = myDetail.ItemUnitPrice
                    myDataRowD("ItemQuantity") = myDetail.ItemQuantity
                    myDataRowD("ItemGrossTotal") = myDetail.ItemGrossTotal
                    ' Detail rows use the If operator as the null guard. If(x Is Nothing,
                    ' DBNull.Value, x) yields an Object that is DBNull.Value when the field is
                    ' unset, so the column is inserted as NULL. Fields without this wrapper are
                    ' assigned directly.
                    myDataRowD("ItemDiscountType") = If(myDetail.ItemDiscountType Is Nothing, DBNull.Value, myDetail.ItemDiscountType)
                    myDataRowD("ItemDiscountAmount") = myDetail.ItemDiscountAmount
                    myDataRowD("ItemTotalPrice") = myDetail.ItemTotalPrice
                    ' Line currency rate and local-currency amounts are copied as supplied. They
                    ' are not derived from the header's CurrencyRate.
                    myDataRowD("ItemCurrencyRate") = myDetail.ItemCurrencyRate
                    myDataRowD("ItemLocalGrossTotal") = myDetail.ItemLocalGrossTotal
                    myDataRowD("ItemLocalDiscountAmount") = myDetail.ItemLocalDiscountAmount
                    myDataRowD("ItemLocalTotalPrice") = myDetail.ItemLocalTotalPrice
                    myDataRowD("ItemRemark1") = If(myDetail.ItemRemark1 Is Nothing, DBNull.Value, myDetail.ItemRemark1)
                    myDataRowD("ItemRemark2") = If(myDetail.ItemRemark2 Is Nothing, DBNull.Value, myDetail.ItemRemark2)
                    ' Match fields link a line to another document. The active flag and item
                    ' number go in directly, while type and document number are null-guarded.
                    myDataRowD("MatchIsActive") = myDetail.MatchIsActive
                    myDataRowD("MatchType") = If(myDetail.MatchType Is Nothing, DBNull.Value, myDetail.MatchType)
                    myDataRowD("MatchDocumentNo") = If(myDetail.MatchDocumentNo Is Nothing, DBNull.Value, myDetail.MatchDocumentNo)
                    myDataRowD("MatchItemNo") = myDetail.MatchItemNo
                    ' On detail rows the audit user and date fields are null-guarded, so unset
                    ' values become NULL.
                    myDataRowD("CreateBy") = If(myDetail.CreateBy Is Nothing, DBNull.Value, myDetail.CreateBy)
                    myDataRowD("CreateDate") = If(myDetail.CreateDate Is Nothing, DBNull.Value, myDetail.CreateDate)
                    myDataRowD("EditBy") = If(myDetail.EditBy Is Nothing, DBNull.Value, myDetail.EditBy)
                    myDataRowD("EditDate") = If(myDetail.EditDate Is Nothing, DBNull.Value, myDetail.EditDate)
                    ' The line stamp is copied directly from the model.
                    myDataRowD("Stamp") = myDetail.Stamp
                    ' Tax ID is optional; the GST flags, percent and the with and without GST unit
                    ' prices and totals that follow are copied as supplied.
                    myDataRowD("AcTaxID") = If(myDetail.AcTaxID Is Nothing, DBNull.Value, myDetail.AcTaxID)
                    myDataRowD("ItemIsGSTInclusive") = myDetail.ItemIsGSTInclusive
                    myDataRowD("ItemIsCapitalGoods") = myDetail.ItemIsCapitalGoods
                    myDataRowD("ItemGSTPercent") = myDetail.ItemGSTPercent
                    myDataRowD("ItemUnitPriceInput") = myDetail.ItemUnitPriceInput
                    myDataRowD("ItemUnitPriceWithGST") = myDetail.ItemUnitPriceWithGST
                    myDataRowD("ItemUnitPriceWithoutGST") = myDetail.ItemUnitPriceWithoutGST
                    myDataRowD("ItemGrossTotalWithGST") = myDetail.ItemGrossTotalWithGST
                    myDataRowD("ItemGrossTotalWithoutGST") = myDetail.ItemGrossTotalWithoutGST
                    myDataRowD("ItemDiscountAmountWithGST") = myDetail.ItemDiscountAmountWithGST
                    myDataRowD("ItemDiscountAmountWithoutGST") = myDetail.ItemDiscountAmountWithoutGST
                    myDataRowD("ItemTotalPriceWithGST") = myDetail.ItemTotalPriceWithGST
                    myDataRowD("ItemTotalPriceWithoutGST") = myDetail.ItemTotalPriceWithoutGST
                    myDataRowD("ItemGSTAmount") = myDetail.ItemGSTAmount
                    myDataRowD("ItemLocalGSTAmount") = myDetail.ItemLocalGSTAmount
                    myDataRowD("ItemLocalGrossTotalWithGST") = myDetail.ItemLocalGrossTotalWithGST
                    myDataRowD("ItemLocalGrossTotalWithoutGST") = myDetail.ItemLocalGrossTotalWithoutGST
                    myDataRowD("ItemLocalDiscountAmountWithGST") = myDetail.ItemLocalDiscountAmountWithGST
                    myDataRowD("ItemLocalDiscountAmountWithoutGST") = myDetail.ItemLocalDiscountAmountWithoutGST
                    myDataRowD("ItemLocalTotalPriceWithGST") = myDetail.ItemLocalTotalPriceWithGST
                    myDataRowD("ItemLocalTotalPriceWithoutGST") = myDetail.ItemLocalTotalPriceWithoutGST
                    ' Each line carries its own posting accounts, department and job, independent
                    ' of the header's values set earlier.
                    myDataRowD("AccountNoItem") = myDetail.AccountNoItem
                    myDataRowD("AccountNoGST") = myDetail.AccountNoGST
                    myDataRowD("AcAccountDepartmentID") = myDetail.AcAccountDepartmentID
                    myDataRowD("AcAccountJobID") = myDetail.AcAccountJobID
                    ' Channel, store, order and order-item IDs are each optional, so a line not
                    ' tied to a sales channel stores NULL in all four.
                    myDataRowD("AcDocumentChannelID") = If(myDetail.AcDocumentChannelID Is Nothing, DBNull.Value, myDetail.AcDocumentChannelID)
                    myDataRowD("AcDocumentChannelStoreID") = If(myDetail.AcDocumentChannelStoreID Is Nothing, DBNull.Value, myDetail.AcDocumentChannelStoreID)
                    myDataRowD("AcDocumentChannelOrderID") = If(myDetail.AcDocumentChannelOrderID Is Nothing, DBNull.Value, myDetail.AcDocumentChannelOrderID)
                    myDataRowD("AcDocumentChannelOrderItemID") = If(myDetail.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, myDetail.AcDocumentChannelOrderItemID)

                    ' Line salesman resolves in three steps: the line's own non-empty AcSalesmanID
                    ' wins, otherwise the header model's non-empty value, otherwise NA. For
                    ' example, a line with "" under a header with "S01" stores S01. A line with ""
                    ' under a header with "" stores NA, the same value the header row received.
                    myDataRowD("AcSalesmanID") = If(Not String.IsNullOrEmpty(myDetail.AcSalesmanID), myDetail.AcSalesmanID, If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID))
                    ' The second salesman has no fallback and stays NULL when unset. Both
                    ' commission amounts are copied whether or not a salesman is present.
                    myDataRowD("AcSalesmanID02") = If(myDetail.AcSalesmanID02 Is Nothing, DBNull.Value, myDetail.AcSalesmanID02)
                    myDataRowD("SalesmanCommissionAmount") = myDetail.SalesmanCommissionAmount
                    myDataRowD("SalesmanCommissionAmount02") = myDetail.SalesmanCommissionAmount02
                    ' Tariff, marketplace order ID, marketplace channel name and barcode are
                    ' optional and null-guarded.
                    myDataRowD("AcTariffID") = If(myDetail.AcTariffID Is Nothing, DBNull.Value, myDetail.AcTariffID)
                    myDataRowD("AcDocumentMarketplaceOrderID") = If(myDetail.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, myDetail.AcDocumentMarketplaceOrderID)
                    myDataRowD("AcDocumentMarketplaceChannelName") = If(myDetail.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, myDetail.AcDocumentMarketplaceChannelName)
                    myDataRowD("StockBarcode") = If(myDetail.StockBarcode Is Nothing, DBNull.Value, myDetail.StockBarcode)

                    myDataRowD("ItemRemark3") = If(myDetail.ItemRemark3 Is Nothing, DBNull.Value, myDetail.ItemRemark3)

                    ' E-invoice line fields: classification, exemption details, measurement,
                    ' product tariff code and origin country are null-guarded. Description, unit
                    ' price, tax type, rates and amounts are assigned directly.
                    myDataRowD("AcEInvoiceItemClassificationID") = If(myDetail.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myDetail.AcEInvoiceItemClassificationID)
                    myDataRowD("EInvoiceItemDescription") = myDetail.EInvoiceItemDescription
                    myDataRowD("EInvoiceItemUnitPrice") = myDetail.EInvoiceItemUnitPrice
                    myDataRowD("AcEInvoiceItemTaxTypeID") = myDetail.AcEInvoiceItemTaxTypeID
                    myDataRowD("EInvoiceItemTaxRate") = myDetail.EInvoiceItemTaxRate
                    myDataRowD("EInvoiceItemTaxAmount") = myDetail.EInvoiceItemTaxAmount
                    myDataRowD("EInvoiceItemTaxExemptionDetails") = If(myDetail.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myDetail.EInvoiceItemTaxExemptionDetails)
                    myDataRowD("EInvoiceItemAmountExemptedFromTax") = myDetail.EInvoiceItemAmountExemptedFromTax
                    myDataRowD("EInvoiceItemSubTotal") = myDetail.EInvoiceItemSubTotal
                    myDataRowD("EInvoiceItemTotalExcludingTax") = myDetail.EInvoiceItemTotalExcludingTax
                    ' Quantity and measurement for the e-invoice line are kept separately from
                    ' ItemQuantity and AcStockUOMID, and are not derived from them here.
                    myDataRowD("EInvoiceItemQuantity") = myDetail.EInvoiceItemQuantity
                    myDataRowD("EInvoiceItemMeasurement") = If(myDetail.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myDetail.EInvoiceItemMeasurement)
                    myDataRowD("EInvoiceItemDiscountRate") = myDetail.EInvoiceItemDiscountRate
                    myDataRowD("EInvoiceItemDiscountAmount") = myDetail.EInvoiceItemDiscountAmount
                    myDataRowD("EInvoiceItemFeeChargeRate") = myDetail.EInvoiceItemFeeChargeRate
                    myDataRowD("EInvoiceItemFeeChargeAmount") = myDetail.EInvoiceItemFeeChargeAmount
                    myDataRowD("EInvoiceItemProductTariffCode") = If(myDetail.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myDetail.EInvoiceItemProductTariffCode)
                    myDataRowD("AcEInvoiceItemOriginCountryID") = If(myDetail.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myDetail.AcEInvoiceItemOriginCountryID)

                    ' Card point exemption ID is optional and stored as NULL when unset.
                    myDataRowD("AcINCardPointExemptID") = If(myDetail.AcINCardPointExemptID Is Nothing, DBNull.Value, myDetail.AcINCardPointExemptID)

                    ' Each added line is in the Added state. With three line models the detail
                    ' table holds three rows, and Update issues three INSERTs.
                    myDataTableAcCusInvoiceD.Rows.Add(myDataRowD)

                Next

                ' The connection is opened only after every row has been built. A field that fails
                ' to convert above therefore stops the method before any insert is attempted.
                ' Because the connection is already open, Update leaves it open between the two
                ' calls.
                cn.Open()
                ' Commit is the only step that makes the inserts permanent. End Using disposes the
                ' transaction both after Commit and when an exception leaves the block early.
                Using myTransaction As SqlTransaction = cn.BeginTransaction()
                    ' SqlClient requires any command run on a connection with a pending
                    ' transaction to carry that transaction. It is therefore set on both select
                    ' commands, which the command builders use when building their insert
                    ' commands.
                    myDataAdapterAcCusInvoiceM.SelectCommand.Transaction = myTransaction
                    myDataAdapterAcCusInvoiceD.SelectCommand.Transaction = myTransaction
                    ' Header first, then lines, so the header row with the lines' AcCusInvoiceMID
                    ' already exists inside the transaction when the detail inserts run.
                    myDataAdapterAcCusInvoiceM.Update(myDataTableAcCusInvoiceM)
                    ' With no detail rows this Update issues no command and the header insert
                    ' alone is committed.
                    myDataAdapterAcCusInvoiceD.Update(myDataTableAcCusInvoiceD)
                    ' Both tables become visible together here. If either Update threw, control
                    ' never reaches this line.
                    myTransaction.Commit()
                End Using

            End Using

            ' Reached only after both Using blocks have ended normally, that is after Commit, so
            ' True means the header and all lines were written.
            DoSaveToDatabase = True

        Catch ex As Exception

            ' Only the message is passed back. Failures from any step end here: an unknown column
            ' name or unconvertible value while building rows, a null model or list, a failed
            ' connection, or a rejected insert.
            paramError = ex.Message
            ' If the header insert succeeded before the detail insert failed, the uncommitted
            ' transaction is rolled back, so no header row is left written when this returns.
            Return False

        End Try

    End Function

#End Region


End Class

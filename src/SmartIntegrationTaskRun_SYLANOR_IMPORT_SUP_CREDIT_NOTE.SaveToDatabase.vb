' Writes one supplier credit note to the database: a single header row in AcSupCreditNoteM and one
' row per line item in AcSupCreditNoteD. Empty-result SELECTs give each DataTable the live table's
' columns, and the header and item models are copied into new rows field by field. A command
' builder generates the INSERT statements. Both adapters share one connection and one transaction,
' so the header and its items are committed together or not at all. The caller gets True on
' success, or False with the exception message in paramError.
Option Explicit On

Imports FlexCel.Core
Imports FlexCel.Report

Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb

Imports DevExpress.Spreadsheet
Imports DevExpress.Utils
Imports DevExpress.Utils.Drawing
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls

Imports SmartAcc = ValbeRo.EldeNix
Imports Newtonsoft.Json
Imports ValbeRo.EldeNix.DynaMod.Models
Imports System.Web.UI.WebControls

Partial Public Class SmartIntegrationTaskRun_SYLANOR_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

#Region "1) Short Description"

    'This is part 4 of 5.  This contains the function DoSaveToDatabase.

#End Region

#Region "3) Subroutines"

#Region "3.2) DoSaveToDatabase"
    ''' <summary>
    ''' Returns True only after both inserts have run and the transaction has committed. On any
    ''' exception it returns False and puts the message in paramError; on success paramError is not
    ''' touched. The models must already hold every value to be stored, including the primary keys
    ''' and the header key on each item. Nothing is computed or looked up here; the values are only
    ''' moved from the models into DataRows and then into the database.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupCreditNoteM As SmartAcc.DynaMod.Models.AcSupCreditNoteM,
                                      ByRef paramMyAcSupCreditNoteD As List(Of SmartAcc.DynaMod.Models.AcSupCreditNoteD),
                                      ByRef paramError As String,
                                      ByRef paramAcSupCreditNoteMFromExcel As DataTable) As Boolean

        ' Starts as False and becomes True at a single point, after the Using block has ended
        ' without an exception. Any earlier failure leaves it False.
        Dim mySuccess As Boolean = False

        ' The two queries are used twice: Fill reads the table schema from them, and the command
        ' builders derive their INSERT statements from the same text. Each query must therefore
        ' name exactly one table.
        Dim selectQueryMaster As String = ""
        Dim selectQueryDetail As String = ""
        ' Declared outside the Using block but only used inside it. The adapters and tables live
        ' only for this call and are not kept on the instance.
        Dim AcSupCreditNoteMAdapter As SqlDataAdapter
        Dim AcSupCreditNoteDAdapter As SqlDataAdapter
        ' These two tables receive the live schema from Fill and then hold only the rows added
        ' below. Since they start empty, Update sees only Added rows and sends INSERTs, never
        ' UPDATE or DELETE.
        Dim dtAcSupCreditNoteM As DataTable
        Dim dtAcSupCreditNoteD As DataTable
        ' Reused only for the header. Each loop pass declares its own detail row.
        Dim newRow As DataRow

        Try

            ' The condition 1 = 2 is never true, so the query returns no rows but still returns
            ' the full column list. Fill uses that list to build matching DataColumns with the
            ' server's types. Every newRow("Name") below must match one of those column names, or
            ' the indexer throws and the method returns False.
            selectQueryMaster = "SELECT * FROM AcSupCreditNoteM WHERE 1 = 2"
            selectQueryDetail = "SELECT * FROM AcSupCreditNoteD WHERE 1 = 2"

            ' Fill opens this connection when it is closed and closes it again afterwards. It is
            ' opened below for the Updates, which share one transaction. Both adapters share it.
            ' Using disposes it even when an exception jumps to the Catch.
            Using mySqlConnection As New SqlConnection(myDBConnection.DBConnectionString)

                ' The builder attached to this adapter reads this SELECT's result metadata to
                ' build its INSERT. The insert therefore follows the table's current columns, not
                ' a hand-written column list.
                AcSupCreditNoteMAdapter = New SqlDataAdapter(selectQueryMaster, mySqlConnection)
                ' Creating the builder attaches it to the adapter; its INSERT command is taken
                ' below, before Update is called.
                Dim aAcSupCreditNoteMCmdBuilder As SqlCommandBuilder = New SqlCommandBuilder(AcSupCreditNoteMAdapter)

                ' This detail adapter works the same way as the header adapter. It has its own
                ' builder so that each table gets its own generated INSERT.
                AcSupCreditNoteDAdapter = New SqlDataAdapter(selectQueryDetail, mySqlConnection)
                Dim aAcSupCreditNoteDCmdBuilder As SqlCommandBuilder = New SqlCommandBuilder(AcSupCreditNoteDAdapter)

                ' The table name is only a label for the in-memory table. The column set comes
                ' entirely from the Fill on the next line.
                dtAcSupCreditNoteM = New DataTable("AcSupCreditNoteM")
                ' With the default MissingSchemaAction, Fill adds the result columns to the empty
                ' table. Since the query matches no rows, the table ends with columns and zero
                ' rows.
                AcSupCreditNoteMAdapter.Fill(dtAcSupCreditNoteM)

                dtAcSupCreditNoteD = New DataTable("AcSupCreditNoteD")
                AcSupCreditNoteDAdapter.Fill(dtAcSupCreditNoteD)

                'INSERT INTO AcSupCreditNoteM
                newRow = dtAcSupCreditNoteM.NewRow

                ' The header key is copied as given. This method does not generate it or check it
                ' for duplicates. If the key already exists, the header INSERT fails inside the
                ' transaction, and nothing from this call is committed.
                newRow("AcSupCreditNoteMID") = paramMyAcSupCreditNoteM.AcSupCreditNoteMID
                newRow("AcSupplierID") = paramMyAcSupCreditNoteM.AcSupplierID
                newRow("AcLocationID") = paramMyAcSupCreditNoteM.AcLocationID
                newRow("DocumentDate") = paramMyAcSupCreditNoteM.DocumentDate
                ' A null or empty term falls back to the literal "CASH". For example, "" or
                ' Nothing stores "CASH", while "30D" is stored unchanged. No other header field
                ' gets a default here.
                newRow("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupCreditNoteM.AcTermID), "CASH", paramMyAcSupCreditNoteM.AcTermID)
                newRow("SupplierCreditNoteNumber") = paramMyAcSupCreditNoteM.SupplierCreditNoteNumber
                ' The document totals are stored exactly as the model holds them. No check is made
                ' here that they agree with the item rows added below.
                newRow("DocumentItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentItemGrossTotal
                newRow("DocumentItemDiscountTotal") = paramMyAcSupCreditNoteM.DocumentItemDiscountTotal
                newRow("DocumentItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentItemTaxTotal
                newRow("DocumentItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentItemTotalPrice
                newRow("DocumentDiscountType") = paramMyAcSupCreditNoteM.DocumentDiscountType
                newRow("DocumentDiscountAmount") = paramMyAcSupCreditNoteM.DocumentDiscountAmount
                newRow("DocumentNetAmount") = paramMyAcSupCreditNoteM.DocumentNetAmount
                newRow("DocumentCentBalance") = paramMyAcSupCreditNoteM.DocumentCentBalance
                newRow("DocumentFinalAmount") = paramMyAcSupCreditNoteM.DocumentFinalAmount
                ' The currency code and rate are copied as given. The local-amount fields that
                ' follow are already converted in the model; this method does not multiply
                ' anything by CurrencyRate.
                newRow("AcCurrencyID") = paramMyAcSupCreditNoteM.AcCurrencyID
                newRow("CurrencyRate") = paramMyAcSupCreditNoteM.CurrencyRate
                newRow("DocumentLocalItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemTaxTotal
                newRow("DocumentLocalItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentLocalItemTotalPrice
                newRow("DocumentLocalDiscountAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmount
                newRow("DocumentLocalNetAmount") = paramMyAcSupCreditNoteM.DocumentLocalNetAmount
                newRow("DocumentLocalCentBalance") = paramMyAcSupCreditNoteM.DocumentLocalCentBalance
                newRow("DocumentLocalFinalAmount") = paramMyAcSupCreditNoteM.DocumentLocalFinalAmount
                newRow("DocumentItemAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemAppliedAmount
                newRow("DocumentUnappliedAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedAmount
                newRow("RefDocumentNo") = paramMyAcSupCreditNoteM.RefDocumentNo
                newRow("DocumentRemark") = paramMyAcSupCreditNoteM.DocumentRemark
                newRow("ExtraRemark1") = paramMyAcSupCreditNoteM.ExtraRemark1
                newRow("ExtraRemark2") = paramMyAcSupCreditNoteM.ExtraRemark2
                newRow("ExtraRemark3") = paramMyAcSupCreditNoteM.ExtraRemark3
                newRow("ExtraRemark4") = paramMyAcSupCreditNoteM.ExtraRemark4
                newRow("DocumentNote") = paramMyAcSupCreditNoteM.DocumentNote
                ' IsCancel and the audit fields come straight from the model. No current time or
                ' user is filled in, so a model with unset audit values stores whatever those
                ' values are.
                newRow("IsCancel") = paramMyAcSupCreditNoteM.IsCancel
                newRow("CreateBy") = paramMyAcSupCreditNoteM.CreateBy
                newRow("CreateDate") = paramMyAcSupCreditNoteM.CreateDate
                newRow("EditBy") = paramMyAcSupCreditNoteM.EditBy
                newRow("EditDate") = paramMyAcSupCreditNoteM.EditDate
                newRow("Stamp") = paramMyAcSupCreditNoteM.Stamp

                ' From here on, the header columns continue in the same pattern: each column takes
                ' the model property of the same name. A new column added to the table needs a
                ' matching line here, or it is left out of the row and gets whatever the database
                ' supplies.
                newRow("ImportDeclarationNumber") = paramMyAcSupCreditNoteM.ImportDeclarationNumber
                newRow("AcCompanyID") = paramMyAcSupCreditNoteM.AcCompanyID
                ' This flag and the WithGST/WithoutGST amounts that follow are stored side by side
                ' as separate columns. Which pair applies is decided by the model's builder, not
                ' here.
                newRow("IsEnableGST") = paramMyAcSupCreditNoteM.IsEnableGST
                newRow("DocumentItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithGST
                newRow("DocumentItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithoutGST
                newRow("DocumentItemDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithGST
                newRow("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithoutGST

                newRow("DocumentItemTotalPriceWithGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithGST
                newRow("DocumentItemTotalPriceWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithoutGST
                newRow("DocumentItemGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAmount
                newRow("DocumentItemLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAmount

                newRow("DocumentLocalItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotal
                newRow("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithGST
                newRow("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                newRow("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                newRow("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                ' The account numbers, department and job are copied as given. Whether they exist
                ' in their master tables is checked only by the database, if at all, when the
                ' insert runs.
                newRow("AccountNoTrade") = paramMyAcSupCreditNoteM.AccountNoTrade
                newRow("AcAccountDepartmentID") = paramMyAcSupCreditNoteM.AcAccountDepartmentID
                newRow("AcAccountJobID") = paramMyAcSupCreditNoteM.AcAccountJobID
                newRow("AccountNoDiscount") = paramMyAcSupCreditNoteM.AccountNoDiscount
                newRow("AccountNoTax") = paramMyAcSupCreditNoteM.AccountNoTax

                ' The adjustment and system amounts are stored separately from
                ' DocumentItemGSTAmount above. No relation between them is computed here.
                newRow("DocumentItemGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAdjustmentAmount
                newRow("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAdjustmentAmount
                newRow("DocumentItemGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTSystemAmount
                newRow("DocumentItemLocalGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTSystemAmount
                newRow("AcTaxIDDocumentDiscount") = paramMyAcSupCreditNoteM.AcTaxIDDocumentDiscount

                ' The document-level discount tax fields are copied together, so the inclusive
                ' flag, percent and amounts stay consistent only if the model set them
                ' consistently.
                newRow("DocumentDiscountIsGSTInclusive") = paramMyAcSupCreditNoteM.DocumentDiscountIsGSTInclusive
                newRow("DocumentDiscountGSTPercent") = paramMyAcSupCreditNoteM.DocumentDiscountGSTPercent
                newRow("DocumentDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentDiscountGSTAmount
                newRow("DocumentLocalDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountGSTAmount
                newRow("DocumentDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithGST
                newRow("DocumentDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithoutGST

                newRow("DocumentLocalDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithGST
                newRow("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithoutGST
                newRow("DocumentTotalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalGSTAmount
                newRow("DocumentTotalLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalLocalGSTAmount
                newRow("AccountNoGSTForDiscount") = paramMyAcSupCreditNoteM.AccountNoGSTForDiscount
                newRow("IsDeferredGST") = paramMyAcSupCreditNoteM.IsDeferredGST

                ' Unlike the date fields wrapped in If blocks further down, this one is assigned
                ' directly. It needs a value the DataColumn accepts.
                newRow("GSTDocumentDate") = paramMyAcSupCreditNoteM.GSTDocumentDate

                ' The applied and unapplied amounts are set at creation time from the model. A new
                ' credit note that has not been applied elsewhere would normally carry them as the
                ' model defines.
                newRow("DocumentItemCurrencyAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemCurrencyAppliedAmount
                newRow("DocumentUnappliedCurrencyAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedCurrencyAmount

                ' The gain, loss and combined amounts are three independent columns. Nothing here
                ' derives the combined value from the other two.
                newRow("DocumentItemExchangeGainAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainAmount
                newRow("DocumentItemExchangeLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeLossAmount
                newRow("DocumentItemExchangeGainLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainLossAmount

                newRow("AcPurchaseGroupMID") = paramMyAcSupCreditNoteM.AcPurchaseGroupMID
                newRow("AccountNoTradeBadDebt") = paramMyAcSupCreditNoteM.AccountNoTradeBadDebt
                newRow("SSTExemptionCertNumber") = paramMyAcSupCreditNoteM.SSTExemptionCertNumber
                newRow("IsEnableSVT") = paramMyAcSupCreditNoteM.IsEnableSVT
                newRow("IsEnableSLT") = paramMyAcSupCreditNoteM.IsEnableSLT
                ' The e-invoice flags and status IDs are stored as received. Later submission
                ' steps outside this method depend on them.
                newRow("IsEnableEInvoiceMYS") = paramMyAcSupCreditNoteM.IsEnableEInvoiceMYS
                newRow("AcEInvoiceDocumentFlowID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentFlowID
                newRow("AcEInvoiceDocumentStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentStatusID
                newRow("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentOverallStatusID

                ' Each optional date is tested before assignment: Nothing writes DBNull.Value,
                ' which becomes SQL NULL through the INSERT parameter. A DataRow takes
                ' DBNull.Value, not Nothing, as its missing-value marker. The same pattern repeats
                ' for every date wrapped in If below.
                If Not paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    newRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                Else
                    newRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    newRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                Else
                    newRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    newRow("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                Else
                    newRow("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    newRow("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom
                Else
                    newRow("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    newRow("EInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo
                Else
                    newRow("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    newRow("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                Else
                    newRow("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    newRow("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                Else
                    newRow("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    newRow("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                Else
                    newRow("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    newRow("EInvoiceEligibleCancelDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom
                Else
                    newRow("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    newRow("EInvoiceEligibleCancelDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo
                Else
                    newRow("EInvoiceEligibleCancelDateTo") = DBNull.Value
                End If

                ' The registration, TIN and address fields for both parties are plain copies.
                ' Empty or Nothing values pass through unchanged, with no defaulting like the one
                ' given to AcTermID.
                newRow("IsConsolidatedEInvoice") = paramMyAcSupCreditNoteM.IsConsolidatedEInvoice
                newRow("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber_Consolidated
                newRow("EInvoiceRegName_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegName_Supplier
                newRow("EInvoiceRegName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegName_Buyer
                newRow("EInvoiceRegTIN_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegTIN_Supplier
                newRow("EInvoiceRegNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegNumber_Supplier
                newRow("EInvoiceSupplierIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceSupplierIsMalaysian
                newRow("EInvoiceSupplierRegType") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegType
                newRow("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                newRow("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                newRow("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_BRN
                newRow("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                newRow("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Supplier
                newRow("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                newRow("EInvoiceRegEmail_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegEmail_Supplier
                newRow("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                newRow("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                newRow("EInvoiceRegTIN_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegTIN_Buyer
                newRow("EInvoiceRegNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegNumber_Buyer
                newRow("EInvoiceBuyerIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceBuyerIsMalaysian

                newRow("EInvoiceBuyerRegType") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegType
                newRow("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                newRow("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                newRow("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_BRN
                newRow("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_ARMY

                newRow("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Buyer
                newRow("EInvoiceRegEmail_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegEmail_Buyer
                ' The supplier address block comes first, then the matching buyer block with the
                ' same column shape, each ending in its state and country IDs.
                newRow("EInvoiceAddressLine0_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Supplier
                newRow("EInvoiceAddressLine1_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Supplier
                newRow("EInvoiceAddressLine2_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Supplier
                newRow("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Supplier
                newRow("EInvoiceAddressCityName_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Supplier
                newRow("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Supplier
                newRow("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                newRow("EInvoiceAddressLine0_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Buyer
                newRow("EInvoiceAddressLine1_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Buyer
                newRow("EInvoiceAddressLine2_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Buyer
                newRow("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Buyer
                newRow("EInvoiceAddressCityName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Buyer
                newRow("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Buyer
                newRow("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Buyer

                newRow("EInvoiceRegContactNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Supplier
                newRow("EInvoiceRegContactNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Buyer

                ' The version, document type and the original validation ID are copied without
                ' validation. A wrong value is rejected, if at all, only by database constraints
                ' when Update runs.
                newRow("EInvoiceVersion") = paramMyAcSupCreditNoteM.EInvoiceVersion
                newRow("AcEInvoiceDocumentTypeID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentTypeID
                newRow("EInvoiceDocumentNumber") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber
                newRow("EInvoiceValidationUUID_Original") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID_Original
                newRow("EInvoiceCancelReason") = paramMyAcSupCreditNoteM.EInvoiceCancelReason
                newRow("EInvoiceDate") = paramMyAcSupCreditNoteM.EInvoiceDate
                newRow("EInvoiceDateTime") = paramMyAcSupCreditNoteM.EInvoiceDateTime
                newRow("EInvoiceIssuerDigitalSignature") = paramMyAcSupCreditNoteM.EInvoiceIssuerDigitalSignature
                newRow("AcEInvoiceCurrencyID") = paramMyAcSupCreditNoteM.AcEInvoiceCurrencyID
                newRow("EInvoiceCurrencyRate") = paramMyAcSupCreditNoteM.EInvoiceCurrencyRate
                newRow("AcEInvoiceBillingFrequencyID") = paramMyAcSupCreditNoteM.AcEInvoiceBillingFrequencyID

                ' The billing period start and end are optional and handled independently. A start
                ' with no end, or the reverse, is stored as given, with NULL for the missing side.
                If Not paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    newRow("EInvoiceBillingPeriodStartDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate
                Else
                    newRow("EInvoiceBillingPeriodStartDate") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    newRow("EInvoiceBillingPeriodEndDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate
                Else
                    newRow("EInvoiceBillingPeriodEndDate") = DBNull.Value
                End If

                ' The per-tax-type totals and the invoice totals that follow are taken from the
                ' model. They are not cross-checked against the item rows or the document totals
                ' above.
                newRow("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                newRow("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType

                newRow("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                newRow("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                newRow("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                newRow("EInvoiceTotalExcludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalExcludingTax
                newRow("EInvoiceTotalIncludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalIncludingTax
                newRow("EInvoiceTotalNetAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalNetAmount
                newRow("EInvoiceTotalDiscountValue") = paramMyAcSupCreditNoteM.EInvoiceTotalDiscountValue
                newRow("EInvoiceTotalFeeChargeAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalFeeChargeAmount
                newRow("EInvoiceTotalTaxAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalTaxAmount
                newRow("EInvoiceTotalPayableAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalPayableAmount
                newRow("EInvoiceRoundingAmount") = paramMyAcSupCreditNoteM.EInvoiceRoundingAmount
                newRow("AcEInvoicePaymentModeID") = paramMyAcSupCreditNoteM.AcEInvoicePaymentModeID
                newRow("EInvoiceSupplierBankAccountNumber") = paramMyAcSupCreditNoteM.EInvoiceSupplierBankAccountNumber
                newRow("EInvoicePaymentTerms") = paramMyAcSupCreditNoteM.EInvoicePaymentTerms
                newRow("EInvoicePrePaymentAmount") = paramMyAcSupCreditNoteM.EInvoicePrePaymentAmount

                ' The prepayment date and date-time are separate nullable columns. Each becomes
                ' NULL on its own when its model value is Nothing.
                If Not paramMyAcSupCreditNoteM.EInvoicePrePaymentDate Is Nothing Then
                    newRow("EInvoicePrePaymentDate") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDate
                Else
                    newRow("EInvoicePrePaymentDate") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    newRow("EInvoicePrePaymentDateTime") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime
                Else
                    newRow("EInvoicePrePaymentDateTime") = DBNull.Value
                End If

                ' The shipping recipient fields mirror the supplier and buyer blocks. They are
                ' copied whether or not the applicable flag on the next line is set.
                newRow("EInvoicePrePaymentReferenceNumber") = paramMyAcSupCreditNoteM.EInvoicePrePaymentReferenceNumber
                newRow("EInvoiceBillReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceBillReferenceNumber
                newRow("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupCreditNoteM.EInvoiceIsShippingRecipientApplicable
                newRow("EInvoiceIsBillingSameAsShipping") = paramMyAcSupCreditNoteM.EInvoiceIsBillingSameAsShipping
                newRow("EInvoiceShippingRecipientName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientName
                newRow("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine0
                newRow("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine1
                newRow("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine2
                newRow("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                newRow("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressCityName
                newRow("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient

                newRow("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                newRow("EInvoiceShippingRecipientTIN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientTIN
                newRow("EInvoiceShippingRecipientRegNumber") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber
                newRow("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                newRow("EInvoiceShippingRecipientRegType") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegType
                newRow("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                newRow("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                newRow("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                newRow("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                ' The customs, trade and charges fields are plain copies.
                ' EInvoiceOtherChargesIsEnabled does not stop the amount and reason from being
                ' stored when it is off.
                newRow("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormReferenceNumber
                newRow("EInvoiceIncoterms") = paramMyAcSupCreditNoteM.EInvoiceIncoterms
                newRow("EInvoiceFreeTradeAgreement") = paramMyAcSupCreditNoteM.EInvoiceFreeTradeAgreement
                newRow("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                newRow("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                newRow("EInvoiceAdditionalDiscountAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalDiscountAmount
                newRow("EInvoiceAdditionalFeeAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalFeeAmount
                newRow("EInvoiceOtherChargesIsEnabled") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesIsEnabled
                newRow("EInvoiceOtherChargesAmount") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesAmount
                newRow("EInvoiceOtherChargesReason") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesReason

                ' The submission and validation identifiers are stored as received. For a freshly
                ' built model they hold whatever defaults the model gives them.
                newRow("EInvoiceSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionUUID
                newRow("EInvoiceValidationUUID") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID

                If Not paramMyAcSupCreditNoteM.EInvoiceValidationDateTime Is Nothing Then
                    newRow("EInvoiceValidationDateTime") = paramMyAcSupCreditNoteM.EInvoiceValidationDateTime
                Else
                    newRow("EInvoiceValidationDateTime") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceValidationDate Is Nothing Then
                    newRow("EInvoiceValidationDate") = paramMyAcSupCreditNoteM.EInvoiceValidationDate
                Else
                    newRow("EInvoiceValidationDate") = DBNull.Value
                End If

                ' These columns record the submission outcome for the document: its ID, code
                ' number, rejection flag and rejection error parts, each in its own column.
                newRow("EInvoiceValidationLink") = paramMyAcSupCreditNoteM.EInvoiceValidationLink
                newRow("EInvoiceSubmissionDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentUUID
                newRow("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                newRow("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                newRow("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                newRow("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                newRow("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                newRow("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails

                ' Request and response records each come as a date, a by-field and a body. Only
                ' the dates get the Nothing-to-DBNull treatment here.
                If Not paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    newRow("EInvoiceSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate
                Else
                    newRow("EInvoiceSubmissionRequestDate") = DBNull.Value
                End If

                newRow("EInvoiceSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBy
                newRow("EInvoiceSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBody

                If Not paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    newRow("EInvoiceSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate
                Else
                    newRow("EInvoiceSubmissionResponseDate") = DBNull.Value
                End If

                newRow("EInvoiceSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBy
                newRow("EInvoiceSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBody

                ' The response error fields for the submission call follow. The same shape repeats
                ' below for the get-submission and cancel calls.
                newRow("EInvoiceSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseIsError
                newRow("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                newRow("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorCode
                newRow("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                newRow("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                newRow("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorDetails

                ' This is the get-submission request and response, with its dates made NULL when
                ' missing and the other fields copied directly.
                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    newRow("EInvoiceGetSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate
                Else
                    newRow("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                End If

                newRow("EInvoiceGetSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBy
                newRow("EInvoiceGetSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBody

                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    newRow("EInvoiceGetSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate
                Else
                    newRow("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                End If
                newRow("EInvoiceGetSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBy
                newRow("EInvoiceGetSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBody

                newRow("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseIsError
                newRow("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                newRow("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                newRow("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                newRow("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                newRow("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                ' These output fields hold values read back from a submission lookup: counts, IDs,
                ' names and status. They are copied one to one.
                newRow("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                newRow("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount

                ' The received, issued, validated, cancel and reject-request date-times below are
                ' each nullable and handled separately, so any subset of them can be NULL.
                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    newRow("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                Else
                    newRow("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                End If

                newRow("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                newRow("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                newRow("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                newRow("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                newRow("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                newRow("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                newRow("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                newRow("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN

                newRow("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                newRow("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                newRow("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName

                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    newRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                Else
                    newRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    newRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                Else
                    newRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    newRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                Else
                    newRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                End If

                ' The output totals and status sit next to the document's own totals above. They
                ' are stored independently and may differ.
                newRow("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                newRow("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                newRow("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                newRow("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                newRow("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus

                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    newRow("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                Else
                    newRow("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    newRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                Else
                    newRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                End If

                newRow("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                newRow("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                ' The cancel request and response fields use the same date, by and body pattern as
                ' the submission calls above.
                If Not paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    newRow("EInvoiceCancelRequestDate") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate
                Else
                    newRow("EInvoiceCancelRequestDate") = DBNull.Value
                End If
                newRow("EInvoiceCancelRequestBy") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBy
                newRow("EInvoiceCancelRequestBody") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBody

                If Not paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    newRow("EInvoiceCancelResponseDate") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate
                Else
                    newRow("EInvoiceCancelResponseDate") = DBNull.Value
                End If

                newRow("EInvoiceCancelResponseBy") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBy
                newRow("EInvoiceCancelResponseBody") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBody
                newRow("EInvoiceCancelResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseIsError
                newRow("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                newRow("EInvoiceCancelResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorCode
                newRow("EInvoiceCancelResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorMessage
                newRow("EInvoiceCancelResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorTarget
                newRow("EInvoiceCancelResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorDetails
                ' The process stamp, name, by, start, end and log fields describe a processing run
                ' and are copied from the model. Only the start and end dates can become NULL.
                newRow("EInvoiceProcessStamp") = paramMyAcSupCreditNoteM.EInvoiceProcessStamp
                newRow("EInvoiceProcessName") = paramMyAcSupCreditNoteM.EInvoiceProcessName
                newRow("EInvoiceProcessBy") = paramMyAcSupCreditNoteM.EInvoiceProcessBy

                If Not paramMyAcSupCreditNoteM.EInvoiceProcessStartDate Is Nothing Then
                    newRow("EInvoiceProcessStartDate") = paramMyAcSupCreditNoteM.EInvoiceProcessStartDate
                Else
                    newRow("EInvoiceProcessStartDate") = DBNull.Value
                End If

                If Not paramMyAcSupCreditNoteM.EInvoiceProcessEndDate Is Nothing Then
                    newRow("EInvoiceProcessEndDate") = paramMyAcSupCreditNoteM.EInvoiceProcessEndDate
                Else
                    newRow("EInvoiceProcessEndDate") = DBNull.Value
                End If

                newRow("EInvoiceProcessLog") = paramMyAcSupCreditNoteM.EInvoiceProcessLog
                newRow("EInvoiceSEPSelfServiceUrl") = paramMyAcSupCreditNoteM.EInvoiceSEPSelfServiceUrl
                newRow("EInvoiceMatchType") = paramMyAcSupCreditNoteM.EInvoiceMatchType
                newRow("EInvoiceMatchDocumentNo") = paramMyAcSupCreditNoteM.EInvoiceMatchDocumentNo
                newRow("EInvoiceMatchReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceMatchReferenceNumber
                ' The advance-cost amounts and calculation method are the last header columns
                ' copied. Any later table column would need a line here to be filled.
                newRow("DocumentItemAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemAdvanceCostAmount
                newRow("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalAdvanceCostAmount
                newRow("AdvanceCostCalculationMethod") = paramMyAcSupCreditNoteM.AdvanceCostCalculationMethod

                ' Adding the row gives it the Added state. That state is what makes the adapter's
                ' Update send the generated INSERT for it; a row created by NewRow but never added
                ' is ignored.
                dtAcSupCreditNoteM.Rows.Add(newRow)

                'INSERT INTO AcSupCreditNoteD
                For Each itemACSupCreditNoteD In paramMyAcSupCreditNoteD
                    ' One DataRow is made per item in list order. For example, a list of 3 items
                    ' adds 3 rows and Update later runs the INSERT 3 times. An empty list adds
                    ' nothing, and only the header is inserted.
                    Dim newRow2 As DataRow = dtAcSupCreditNoteD.NewRow             'create a new datatable row
                    ' The detail key is taken from the item model. Duplicates within the list or
                    ' against existing rows make the detail INSERT fail and roll back the whole
                    ' call, header included.
                    newRow2("AcSupCreditNoteDID") = itemACSupCreditNoteD.AcSupCreditNoteDID
                    ' The header link is read from each item, not from paramMyAcSupCreditNoteM.
                    ' The items are tied to the header inserted above only when the caller has set
                    ' both to the same value.
                    newRow2("AcSupCreditNoteMID") = itemACSupCreditNoteD.AcSupCreditNoteMID
                    ' ItemNo and ItemDisplaySeq are stored as given. The loop does not number the
                    ' rows, so their order and uniqueness come from the caller.
                    newRow2("ItemNo") = itemACSupCreditNoteD.ItemNo
                    newRow2("ItemDisplaySeq") = itemACSupCreditNoteD.ItemDisplaySeq
                    newRow2("AcCompanyID") = itemACSupCreditNoteD.AcCompanyID
                    newRow2("AcStockID") = itemACSupCreditNoteD.AcStockID
                    newRow2("AcStockUOMID") = itemACSupCreditNoteD.AcStockUOMID
                    ' The price, quantity and totals are copied, not recomputed. ItemGrossTotal is
                    ' not derived from ItemUnitPrice times ItemQuantity here.
                    newRow2("ItemUnitPrice") = itemACSupCreditNoteD.ItemUnitPrice
                    newRow2("ItemQuantity") = itemACSupCreditNoteD.ItemQuantity
                    newRow2("ItemGrossTotal") = itemACSupCreditNoteD.ItemGrossTotal
                    ' VB's If operator returns DBNull.Value when the property is Nothing and the
                    ' value otherwise, which gives SQL NULL for a missing string. The same pattern
                    ' is used for the other reference-type item fields below.
                    newRow2("ItemDiscountType") = If(itemACSupCreditNoteD.ItemDiscountType Is Nothing, DBNull.Value, itemACSupCreditNoteD.ItemDiscountType)
                    newRow2("ItemDiscountAmount") = itemACSupCreditNoteD.ItemDiscountAmount
                    newRow2("ItemTaxInput") = itemACSupCreditNoteD.ItemTaxInput
                    newRow2("ItemTaxAmount") = itemACSupCreditNoteD.ItemTaxAmount
                    newRow2("ItemTotalPrice") = itemACSupCreditNoteD.ItemTotalPrice
                    ' Each item carries its own currency rate next to the header's CurrencyRate.
                    ' The local amounts that follow are stored as given, not converted here.
                    newRow2("ItemCurrencyRate") = itemACSupCreditNoteD.ItemCurrencyRate
                    newRow2("ItemLocalGrossTotal") = itemACSupCreditNoteD.ItemLocalGrossTotal
                    newRow2("ItemLocalDiscountAmount") = itemACSupCreditNoteD.ItemLocalDiscountAmount
                    newRow2("ItemLocalTaxAmount") = itemACSupCreditNoteD.ItemLocalTaxAmount
                    newRow2("ItemLocalTotalPrice") = itemACSupCreditNoteD.ItemLocalTotalPrice
                    ' A missing remark becomes NULL, not an empty string, because of the Nothing
                    ' test.
                    newRow2("ItemRemark1") = If(itemACSupCreditNoteD.ItemRemark1 Is Nothing, DBNull.Value, itemACSupCreditNoteD.ItemRemark1)
                    newRow2("ItemRemark2") = If(itemACSupCreditNoteD.ItemRemark2 Is Nothing, DBNull.Value, itemACSupCreditNoteD.ItemRemark2)
                    ' The match fields link an item to another document. MatchType and
                    ' MatchDocumentNo can become NULL, while MatchIsActive and MatchItemNo are
                    ' copied directly.
                    newRow2("MatchIsActive") = itemACSupCreditNoteD.MatchIsActive
                    newRow2("MatchType") = If(itemACSupCreditNoteD.MatchType Is Nothing, DBNull.Value, itemACSupCreditNoteD.MatchType)
                    newRow2("MatchDocumentNo") = If(itemACSupCreditNoteD.MatchDocumentNo Is Nothing, DBNull.Value, itemACSupCreditNoteD.MatchDocumentNo)
                    newRow2("MatchItemNo") = itemACSupCreditNoteD.MatchItemNo
                    newRow2("SupplierSKU") = itemACSupCreditNoteD.SupplierSKU
                    ' The audit user fields become NULL when Nothing. No default user is filled in
                    ' for the items.
                    newRow2("CreateBy") = If(itemACSupCreditNoteD.CreateBy Is Nothing, DBNull.Value, itemACSupCreditNoteD.CreateBy)
                    ' CreateDate is a nullable date. .Value unwraps it only in the branch where it
                    ' has a value, and DBNull.Value is stored when it has none. EditDate below
                    ' works the same way.
                    newRow2("CreateDate") = If(itemACSupCreditNoteD.CreateDate Is Nothing, DBNull.Value, itemACSupCreditNoteD.CreateDate.Value)
                    newRow2("EditBy") = If(itemACSupCreditNoteD.EditBy Is Nothing, DBNull.Value, itemACSupCreditNoteD.EditBy)
                    newRow2("EditDate") = If(itemACSupCreditNoteD.EditDate Is Nothing, DBNull.Value, itemACSupCreditNoteD.EditDate.Value)
                    ' Stamp and AcLocationID are copied directly. The item's location is not taken
                    ' from the header's AcLocationID.
                    newRow2("Stamp") = itemACSupCreditNoteD.Stamp
                    newRow2("AcLocationID") = itemACSupCreditNoteD.AcLocationID
                    ' A missing tax ID becomes NULL rather than being replaced by a default tax.
                    newRow2("AcTaxID") = If(itemACSupCreditNoteD.AcTaxID Is Nothing, DBNull.Value, itemACSupCreditNoteD.AcTaxID)
                    ' The item tax flags and the WithGST/WithoutGST price pairs are copied side by
                    ' side. Which set applies is decided when the model is built.
                    newRow2("ItemIsGSTInclusive") = itemACSupCreditNoteD.ItemIsGSTInclusive
                    newRow2("ItemIsCapitalGoods") = itemACSupCreditNoteD.ItemIsCapitalGoods
                    newRow2("ItemGSTPercent") = itemACSupCreditNoteD.ItemGSTPercent
                    newRow2("ItemUnitPriceInput") = itemACSupCreditNoteD.ItemUnitPriceInput
                    newRow2("ItemUnitPriceWithGST") = itemACSupCreditNoteD.ItemUnitPriceWithGST
                    newRow2("ItemUnitPriceWithoutGST") = itemACSupCreditNoteD.ItemUnitPriceWithoutGST
                    newRow2("ItemGrossTotalWithGST") = itemACSupCreditNoteD.ItemGrossTotalWithGST
                    newRow2("ItemGrossTotalWithoutGST") = itemACSupCreditNoteD.ItemGrossTotalWithoutGST
                    newRow2("ItemDiscountAmountWithGST") = itemACSupCreditNoteD.ItemDiscountAmountWithGST
                    newRow2("ItemDiscountAmountWithoutGST") = itemACSupCreditNoteD.ItemDiscountAmountWithoutGST
                    newRow2("ItemTotalPriceWithGST") = itemACSupCreditNoteD.ItemTotalPriceWithGST
                    newRow2("ItemTotalPriceWithoutGST") = itemACSupCreditNoteD.ItemTotalPriceWithoutGST
                    newRow2("ItemGSTAmount") = itemACSupCreditNoteD.ItemGSTAmount
                    newRow2("ItemLocalGSTAmount") = itemACSupCreditNoteD.ItemLocalGSTAmount
                    newRow2("ItemLocalGrossTotalWithGST") = itemACSupCreditNoteD.ItemLocalGrossTotalWithGST
                    newRow2("ItemLocalGrossTotalWithoutGST") = itemACSupCreditNoteD.ItemLocalGrossTotalWithoutGST
                    newRow2("ItemLocalDiscountAmountWithGST") = itemACSupCreditNoteD.ItemLocalDiscountAmountWithGST
                    newRow2("ItemLocalDiscountAmountWithoutGST") = itemACSupCreditNoteD.ItemLocalDiscountAmountWithoutGST
                    newRow2("ItemLocalTotalPriceWithGST") = itemACSupCreditNoteD.ItemLocalTotalPriceWithGST
                    newRow2("ItemLocalTotalPriceWithoutGST") = itemACSupCreditNoteD.ItemLocalTotalPriceWithoutGST

                    ' The item accounts, department and job come from the item itself, separately
                    ' from the header's values of the same name.
                    newRow2("AccountNoItem") = itemACSupCreditNoteD.AccountNoItem
                    newRow2("AccountNoGST") = itemACSupCreditNoteD.AccountNoGST
                    newRow2("AcAccountDepartmentID") = itemACSupCreditNoteD.AcAccountDepartmentID
                    newRow2("AcAccountJobID") = itemACSupCreditNoteD.AcAccountJobID
                    newRow2("ItemGSTAdjustmentAmount") = itemACSupCreditNoteD.ItemGSTAdjustmentAmount
                    newRow2("ItemGSTSystemAmount") = itemACSupCreditNoteD.ItemGSTSystemAmount
                    newRow2("ItemLocalGSTAdjustmentAmount") = itemACSupCreditNoteD.ItemLocalGSTAdjustmentAmount
                    newRow2("ItemLocalGSTSystemAmount") = itemACSupCreditNoteD.ItemLocalGSTSystemAmount
                    newRow2("AccountNoDeferredGST") = itemACSupCreditNoteD.AccountNoDeferredGST
                    ' The tariff and barcode references become NULL when absent.
                    newRow2("AcTariffID") = If(itemACSupCreditNoteD.AcTariffID Is Nothing, DBNull.Value, itemACSupCreditNoteD.AcTariffID)
                    newRow2("StockBarcode") = If(itemACSupCreditNoteD.StockBarcode Is Nothing, DBNull.Value, itemACSupCreditNoteD.StockBarcode)
                    newRow2("ItemRemark3") = If(itemACSupCreditNoteD.ItemRemark3 Is Nothing, DBNull.Value, itemACSupCreditNoteD.ItemRemark3)
                    ' The e-invoice item fields follow. Only the classification, exemption
                    ' details, measurement, tariff code and origin country are turned to NULL when
                    ' Nothing.
                    newRow2("AcEInvoiceItemClassificationID") = If(itemACSupCreditNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, itemACSupCreditNoteD.AcEInvoiceItemClassificationID)
                    newRow2("EInvoiceItemDescription") = itemACSupCreditNoteD.EInvoiceItemDescription
                    newRow2("EInvoiceItemUnitPrice") = itemACSupCreditNoteD.EInvoiceItemUnitPrice
                    newRow2("AcEInvoiceItemTaxTypeID") = itemACSupCreditNoteD.AcEInvoiceItemTaxTypeID
                    newRow2("EInvoiceItemTaxRate") = itemACSupCreditNoteD.EInvoiceItemTaxRate
                    newRow2("EInvoiceItemTaxAmount") = itemACSupCreditNoteD.EInvoiceItemTaxAmount
                    newRow2("EInvoiceItemTaxExemptionDetails") = If(itemACSupCreditNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, itemACSupCreditNoteD.EInvoiceItemTaxExemptionDetails)
                    newRow2("EInvoiceItemAmountExemptedFromTax") = itemACSupCreditNoteD.EInvoiceItemAmountExemptedFromTax
                    newRow2("EInvoiceItemSubTotal") = itemACSupCreditNoteD.EInvoiceItemSubTotal
                    newRow2("EInvoiceItemTotalExcludingTax") = itemACSupCreditNoteD.EInvoiceItemTotalExcludingTax
                    newRow2("EInvoiceItemQuantity") = itemACSupCreditNoteD.EInvoiceItemQuantity
                    newRow2("EInvoiceItemMeasurement") = If(itemACSupCreditNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, itemACSupCreditNoteD.EInvoiceItemMeasurement)
                    newRow2("EInvoiceItemDiscountRate") = itemACSupCreditNoteD.EInvoiceItemDiscountRate
                    newRow2("EInvoiceItemDiscountAmount") = itemACSupCreditNoteD.EInvoiceItemDiscountAmount
                    newRow2("EInvoiceItemFeeChargeRate") = itemACSupCreditNoteD.EInvoiceItemFeeChargeRate
                    newRow2("EInvoiceItemFeeChargeAmount") = itemACSupCreditNoteD.EInvoiceItemFeeChargeAmount
                    newRow2("EInvoiceItemProductTariffCode") = If(itemACSupCreditNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, itemACSupCreditNoteD.EInvoiceItemProductTariffCode)
                    newRow2("AcEInvoiceItemOriginCountryID") = If(itemACSupCreditNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, itemACSupCreditNoteD.AcEInvoiceItemOriginCountryID)
                    ' The advance-cost amounts are the last item columns, matching the header's
                    ' advance-cost fields.
                    newRow2("ItemAdvanceCostAmount") = itemACSupCreditNoteD.ItemAdvanceCostAmount
                    newRow2("ItemLocalAdvanceCostAmount") = itemACSupCreditNoteD.ItemLocalAdvanceCostAmount

                    ' Adding the row marks it Added, so the detail Update sends an INSERT for it.
                    dtAcSupCreditNoteD.Rows.Add(newRow2)            'add row to datatable
                Next

                ' The INSERT commands are taken from the builders now so that a transaction can be
                ' attached to them. While a transaction is pending on the connection, SqlClient
                ' rejects a command that has no Transaction set, so the Updates below would throw.
                AcSupCreditNoteMAdapter.InsertCommand = aAcSupCreditNoteMCmdBuilder.GetInsertCommand()
                AcSupCreditNoteDAdapter.InsertCommand = aAcSupCreditNoteDCmdBuilder.GetInsertCommand()
                ' The connection must be open before BeginTransaction. Because it is already open,
                ' both Updates use it as it is and leave it open for the Commit.
                mySqlConnection.Open()
                ' If Commit is never reached, disposing the transaction at End Using rolls back
                ' any rows already inserted. A failed detail insert therefore also undoes the
                ' header insert.
                Using myTrans As SqlTransaction = mySqlConnection.BeginTransaction()
                    ' Both insert commands are enlisted in the same transaction. This is what
                    ' makes the header and its items one unit.
                    AcSupCreditNoteMAdapter.InsertCommand.Transaction = myTrans
                    AcSupCreditNoteDAdapter.InsertCommand.Transaction = myTrans
                    ' The header is inserted first, so its row already exists in the transaction
                    ' when the item inserts run. The adapter sends one INSERT for each Added row,
                    ' so one INSERT here.
                    AcSupCreditNoteMAdapter.Update(dtAcSupCreditNoteM)
                    ' Runs only if the header insert did not throw. An exception here still goes to
                    ' the Catch and makes the method return False, with the header not committed.
                    AcSupCreditNoteDAdapter.Update(dtAcSupCreditNoteD)
                    ' The header and all items become visible together only at this point. An
                    ' exception before this line leaves nothing committed.
                    myTrans.Commit()
                End Using

            End Using

            ' This line is reached only when the Using block has finished: the connection is
            ' closed and the transaction committed.
            mySuccess = True

        Catch ex As Exception
            ' Only the message text is passed back. Schema errors from a wrong column name, type
            ' conversion errors and SQL errors all end up here the same way.
            paramError = ex.Message
            mySuccess = False
        End Try

        ' The caller reads this flag; paramError carries detail only when it is False.
        Return mySuccess

    End Function
#End Region

#End Region

End Class

Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.EldeNix.DynaMod.DAL
Imports ValbeRo.EldeNix.Framework.Data
Imports ValbeRo.EldeNix.Framework.Helper
Imports ValbeRo.EldeNix.DynaMod.TaskLib
Imports System.IO

Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Net.Http.Headers

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Inserts one AcSupCreditNoteM row from paramMyAcSupCreditNoteM, plus one AcSupCreditNoteD row
    ''' for each item in paramMyAcSupCreditNoteD. Each property goes to the column of the same name.
    ''' Returns True when both inserts finish. On any exception it returns False and puts the
    ''' message in paramError. Of the ByRef arguments, only paramError is assigned here.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupCreditNoteM As AcSupCreditNoteM, ByRef paramMyAcSupCreditNoteD As List(Of AcSupCreditNoteD), ByRef paramError As String, ByRef paramAcSupCreditNoteMFromExcel As DataTable) As Boolean
        ' The function name also serves as the return value. Starting it at False means any path
        ' that leaves before the final assignment reports failure.
        DoSaveToDatabase = False

        ' The Catch sits outside both Using blocks. When something inside them throws, the
        ' transaction and the connection are disposed before the Catch body runs. So by the time
        ' paramError is set, any uncommitted insert has already been rolled back and the
        ' connection is closed. No later cleanup is needed in the Catch.
        Try
            ' The condition 1 = 2 is never true, so these selects return no rows. They exist only
            ' to describe each table's columns for Fill and for the command builders.
            Dim strSQLM As String = "SELECT * FROM AcSupCreditNoteM WHERE 1 = 2"
            ' The header and the lines each get their own select, adapter and builder. A
            ' SqlCommandBuilder produces commands for the one table its adapter's select reads. A
            ' single select over both tables could not give the two separate INSERT statements
            ' that the two Update calls need.
            Dim strSQLD As String = "SELECT * FROM AcSupCreditNoteD WHERE 1 = 2"

            ' The Using block disposes the connection on every exit, including when an exception
            ' jumps to the Catch. Fill opens it because it is closed when Fill starts, and closes
            ' it again when done. It is opened here before the two Update calls so that both run
            ' in one transaction.
            Using con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' Both adapters receive the same con object rather than a connection string. The
                ' transaction begun on con later can therefore cover the inserts of both adapters.
                ' strSQLM becomes this adapter's SelectCommand, which is the command whose
                ' Transaction property is set just before Update.
                Dim sdaM As New SqlClient.SqlDataAdapter(strSQLM, con)
                ' Creating the SqlCommandBuilder attaches it to sdaM. When sdaM.Update runs, it
                ' builds the INSERT for the header table from this builder. The variable is never
                ' read again, but without this line sdaM has no InsertCommand, and Update throws
                ' on the added row.
                Dim cmdBuilderM As New SqlClient.SqlCommandBuilder(sdaM)
                ' sdaD reads and writes only AcSupCreditNoteD. The header and line inserts travel
                ' through separate adapters but over the one shared connection, so they can take
                ' part in the same transaction.
                Dim sdaD As New SqlClient.SqlDataAdapter(strSQLD, con)
                ' This builder does the same for sdaD. It supplies the INSERT that sdaD.Update
                ' uses for the line rows.
                Dim cmdBuilderD As New SqlClient.SqlCommandBuilder(sdaD)

                ' The name passed to the DataTable only labels the in-memory table. The builder
                ' takes the target table for its INSERT from the adapter's select, so renaming dtM
                ' would not change where the row is written.
                Dim dtM As New DataTable("AcSupCreditNoteM")
                ' Fill loads no rows here. It only creates the columns of AcSupCreditNoteM with
                ' their types. Every column name used in the assignments below must exist in that
                ' table. A missing or renamed column throws ArgumentException at its assignment,
                ' and the message ends up in paramError. Fill adds no primary key, nullability or
                ' length rules, so the database checks those only at Update.
                sdaM.Fill(dtM)

                ' dtM and dtD are local and start empty on every call. The rows sent to the
                ' database are exactly the ones built in this call, and nothing from an earlier
                ' import is carried over.
                Dim dtD As New DataTable("AcSupCreditNoteD")
                ' This is the same empty fill for the line table. dtD ends up with the columns of
                ' AcSupCreditNoteD and no rows.
                sdaD.Fill(dtD)

                ' Exactly one header row is built per call, however many line objects arrive. Each
                ' credit note therefore needs its own call to this method.
                Dim drM As DataRow
                ' NewRow returns a row shaped like dtM that is not yet part of it. Columns not
                ' assigned below stay DBNull. If a value has the wrong type for its column, the
                ' assignment either converts it or throws ArgumentException on that line, before
                ' anything is sent.
                drM = dtM.NewRow

                ' The header key comes from the model. Nothing in this method generates it or
                ' checks it for duplicates, so if the database rejects the value, that surfaces at
                ' sdaM.Update and the method returns False.
                drM("AcSupCreditNoteMID") = paramMyAcSupCreditNoteM.AcSupCreditNoteMID
                ' AcSupplierID is copied without any lookup. This method does not check that the
                ' supplier exists. If the database rejects the value, that shows up only at
                ' sdaM.Update, and the whole save returns False.
                drM("AcSupplierID") = paramMyAcSupCreditNoteM.AcSupplierID
                ' The header location is written on its own. Each line later writes its own
                ' AcLocationID from the line object, and nothing here makes the header and line
                ' locations match.
                drM("AcLocationID") = paramMyAcSupCreditNoteM.AcLocationID
                ' DocumentDate is written as given, with no step that turns Nothing into DBNull.
                ' The same holds further down for CreateDate, EditDate, GSTDocumentDate,
                ' EInvoiceDate and EInvoiceDateTime. The e-invoice dates handled by If blocks
                ' below are treated differently.
                drM("DocumentDate") = paramMyAcSupCreditNoteM.DocumentDate
                ' A null or empty term becomes "CASH". Any other text, including a string of only
                ' spaces, is stored unchanged. For example, Nothing gives "CASH", "" gives "CASH",
                ' and "30D" stays "30D". No other header field gets a default here.
                drM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupCreditNoteM.AcTermID), "CASH", paramMyAcSupCreditNoteM.AcTermID)
                ' SupplierCreditNoteNumber is not compared with rows already in the table.
                ' Importing the same document twice builds an identical header both times, and
                ' whether the second insert succeeds depends only on the database's own keys and
                ' constraints.
                drM("SupplierCreditNoteNumber") = paramMyAcSupCreditNoteM.SupplierCreditNoteNumber
                ' None of the document item totals is summed from the lines here. For example, if
                ' two lines carry ItemGrossTotal 40.00 and 60.00, DocumentItemGrossTotal is still
                ' whatever the model holds. That may be 100.00, 90.00 or anything else.
                drM("DocumentItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentItemGrossTotal
                drM("DocumentItemDiscountTotal") = paramMyAcSupCreditNoteM.DocumentItemDiscountTotal
                drM("DocumentItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentItemTaxTotal
                drM("DocumentItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentItemTotalPrice
                ' The document discount type and amount are passed through as data only. This
                ' method applies neither of them to DocumentNetAmount or any other total.
                drM("DocumentDiscountType") = paramMyAcSupCreditNoteM.DocumentDiscountType
                drM("DocumentDiscountAmount") = paramMyAcSupCreditNoteM.DocumentDiscountAmount
                drM("DocumentNetAmount") = paramMyAcSupCreditNoteM.DocumentNetAmount
                ' No rounding or balancing happens in this method. If the model holds net 10.03,
                ' cent balance -0.03 and final 10.00, those three numbers are written unchanged. A
                ' final amount of 9.00 would be written just as readily, because the values are
                ' never checked against each other.
                drM("DocumentCentBalance") = paramMyAcSupCreditNoteM.DocumentCentBalance
                drM("DocumentFinalAmount") = paramMyAcSupCreditNoteM.DocumentFinalAmount
                ' The currency ID is written next to the rate, but the rate is not looked up from
                ' the currency. Any rate the model carries is stored with any currency.
                drM("AcCurrencyID") = paramMyAcSupCreditNoteM.AcCurrencyID
                ' The Local amounts below are stored as given. They are not computed here from the
                ' foreign amounts with CurrencyRate. For example, a total of 100.00 at rate 4.5 is
                ' not turned into 450.00 by this method.
                drM("CurrencyRate") = paramMyAcSupCreditNoteM.CurrencyRate
                ' Each of these local totals is copied from its own model property. A change to
                ' one of the foreign totals above does not flow into its local counterpart here.
                drM("DocumentLocalItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemTaxTotal
                drM("DocumentLocalItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentLocalItemTotalPrice
                drM("DocumentLocalDiscountAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmount
                drM("DocumentLocalNetAmount") = paramMyAcSupCreditNoteM.DocumentLocalNetAmount
                drM("DocumentLocalCentBalance") = paramMyAcSupCreditNoteM.DocumentLocalCentBalance
                drM("DocumentLocalFinalAmount") = paramMyAcSupCreditNoteM.DocumentLocalFinalAmount
                ' The applied and unapplied amounts are stored as the model holds them. Neither is
                ' derived from the other or from DocumentFinalAmount, so a new note could be saved
                ' with a nonzero applied amount if the caller sets one.
                drM("DocumentItemAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemAppliedAmount
                drM("DocumentUnappliedAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedAmount
                ' Reference and remark text is written without trimming or other changes. A value
                ' such as "  REF1 " keeps its spaces, and an empty string is stored as empty text
                ' rather than NULL.
                drM("RefDocumentNo") = paramMyAcSupCreditNoteM.RefDocumentNo
                drM("DocumentRemark") = paramMyAcSupCreditNoteM.DocumentRemark
                drM("ExtraRemark1") = paramMyAcSupCreditNoteM.ExtraRemark1
                drM("ExtraRemark2") = paramMyAcSupCreditNoteM.ExtraRemark2
                drM("ExtraRemark3") = paramMyAcSupCreditNoteM.ExtraRemark3
                drM("ExtraRemark4") = paramMyAcSupCreditNoteM.ExtraRemark4
                drM("DocumentNote") = paramMyAcSupCreditNoteM.DocumentNote
                ' IsCancel is taken from the model like any other field. Nothing forces it to
                ' False, so a note built with IsCancel True is inserted already marked that way.
                drM("IsCancel") = paramMyAcSupCreditNoteM.IsCancel
                ' The audit fields come from the model as given. This method does not fill in the
                ' current user or the clock time, so the stored CreateBy, CreateDate, EditBy and
                ' EditDate are whatever the caller prepared.
                drM("CreateBy") = paramMyAcSupCreditNoteM.CreateBy
                drM("CreateDate") = paramMyAcSupCreditNoteM.CreateDate
                drM("EditBy") = paramMyAcSupCreditNoteM.EditBy
                drM("EditDate") = paramMyAcSupCreditNoteM.EditDate
                ' Stamp is copied, not generated, so two saves with the same model carry the same
                ' Stamp value.
                drM("Stamp") = paramMyAcSupCreditNoteM.Stamp
                drM("ImportDeclarationNumber") = paramMyAcSupCreditNoteM.ImportDeclarationNumber
                ' The header's AcCompanyID is written independently of the AcCompanyID that each
                ' line carries. Nothing here checks that the lines belong to the same company as
                ' the header.
                drM("AcCompanyID") = paramMyAcSupCreditNoteM.AcCompanyID
                ' IsEnableGST does not control anything in this method. All of the GST-related
                ' amounts below are written whether the flag is True or False.
                drM("IsEnableGST") = paramMyAcSupCreditNoteM.IsEnableGST
                drM("DocumentItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithGST
                drM("DocumentItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithoutGST
                drM("DocumentItemDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithGST
                drM("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithoutGST
                drM("DocumentItemTotalPriceWithGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithGST
                drM("DocumentItemTotalPriceWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithoutGST
                drM("DocumentItemGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAmount
                ' The local GST amount and the local gross totals are copied as given. None of
                ' them is computed from CurrencyRate and the matching foreign amount.
                drM("DocumentItemLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAmount
                drM("DocumentLocalItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotal
                drM("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithGST
                drM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                drM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                drM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST

                ' DoPostingTransaction later passes only AcSupCreditNoteMID to
                ' pfPostSupCreditNoteEInvoice. Anything the posting step needs, such as these
                ' account, department and job values, has to be read back from the database, and
                ' this row is where they are stored.
                drM("AccountNoTrade") = paramMyAcSupCreditNoteM.AccountNoTrade
                drM("AcAccountDepartmentID") = paramMyAcSupCreditNoteM.AcAccountDepartmentID
                drM("AcAccountJobID") = paramMyAcSupCreditNoteM.AcAccountJobID
                drM("AccountNoDiscount") = paramMyAcSupCreditNoteM.AccountNoDiscount
                drM("AccountNoTax") = paramMyAcSupCreditNoteM.AccountNoTax
                ' The adjustment and system GST amounts are stored side by side. Neither is
                ' computed from the other, and no difference between them is derived here.
                drM("DocumentItemGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAdjustmentAmount
                drM("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAdjustmentAmount
                drM("DocumentItemGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTSystemAmount
                drM("DocumentItemLocalGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTSystemAmount
                ' The document-discount tax ID and the inclusive flag are stored as data. They are
                ' not used here to split DocumentDiscountAmount into taxed and untaxed parts.
                drM("AcTaxIDDocumentDiscount") = paramMyAcSupCreditNoteM.AcTaxIDDocumentDiscount
                drM("DocumentDiscountIsGSTInclusive") = paramMyAcSupCreditNoteM.DocumentDiscountIsGSTInclusive

                ' The discount GST percent and the discount GST amounts are independent inputs.
                ' For example, a percent of 6 with a discount of 100.00 does not produce 6.00 in
                ' this method; the amount column receives only what the model holds.
                drM("DocumentDiscountGSTPercent") = paramMyAcSupCreditNoteM.DocumentDiscountGSTPercent
                drM("DocumentDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentDiscountGSTAmount
                drM("DocumentLocalDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountGSTAmount
                drM("DocumentDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithGST
                drM("DocumentDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithoutGST
                drM("DocumentLocalDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithGST
                drM("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithoutGST
                ' DocumentTotalGSTAmount is not the sum of DocumentItemGSTAmount and
                ' DocumentDiscountGSTAmount as computed here. Both the total and its parts are
                ' written exactly as the model holds them.
                drM("DocumentTotalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalGSTAmount
                drM("DocumentTotalLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalLocalGSTAmount

                ' IsDeferredGST is stored as a flag only. GSTDocumentDate and the account columns
                ' are written the same way whatever its value.
                drM("AccountNoGSTForDiscount") = paramMyAcSupCreditNoteM.AccountNoGSTForDiscount
                drM("IsDeferredGST") = paramMyAcSupCreditNoteM.IsDeferredGST
                drM("GSTDocumentDate") = paramMyAcSupCreditNoteM.GSTDocumentDate
                ' The currency applied and unapplied amounts are copied separately from the local
                ' ones at DocumentItemAppliedAmount. No conversion between the two pairs happens
                ' here.
                drM("DocumentItemCurrencyAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemCurrencyAppliedAmount
                drM("DocumentUnappliedCurrencyAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedCurrencyAmount

                ' Gain, loss and the combined gain/loss figure are three independent inputs. For
                ' example, gain 5.00 and loss 2.00 do not yield 3.00 in the third column unless
                ' the model already holds 3.00.
                drM("DocumentItemExchangeGainAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainAmount
                drM("DocumentItemExchangeLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeLossAmount
                drM("DocumentItemExchangeGainLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainLossAmount
                ' AcPurchaseGroupMID and the bad-debt trade account are copied without lookup. Any
                ' reference check happens only in the database at Update.
                drM("AcPurchaseGroupMID") = paramMyAcSupCreditNoteM.AcPurchaseGroupMID
                drM("AccountNoTradeBadDebt") = paramMyAcSupCreditNoteM.AccountNoTradeBadDebt
                ' The exemption certificate number and the IsEnableSVT and IsEnableSLT flags are
                ' stored only. None of them changes which fields this method writes.
                drM("SSTExemptionCertNumber") = paramMyAcSupCreditNoteM.SSTExemptionCertNumber
                drM("IsEnableSVT") = paramMyAcSupCreditNoteM.IsEnableSVT
                drM("IsEnableSLT") = paramMyAcSupCreditNoteM.IsEnableSLT

                ' The e-invoice enable flag and the three status IDs come from the model. This
                ' method sets no starting e-invoice status of its own, so a new row's e-invoice
                ' state is exactly what the caller put on the model.
                drM("IsEnableEInvoiceMYS") = paramMyAcSupCreditNoteM.IsEnableEInvoiceMYS
                drM("AcEInvoiceDocumentFlowID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentFlowID
                drM("AcEInvoiceDocumentStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentStatusID
                drM("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentOverallStatusID
                ' From here on, each optional e-invoice date is tested for Nothing. When it is
                ' absent, DBNull.Value is stored so the column gets SQL NULL. The same If/Else
                ' pattern repeats for the billing period, prepayment, validation, submission,
                ' get-submission, cancel and process dates.
                If Not paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    ' Only this branch reads the date property. When the property holds a value,
                    ' the column receives that value; otherwise the Else branch writes SQL NULL.
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                End If
                ' Each date in a From/To pair is tested on its own. A From with a value and a To
                ' of Nothing stores the date and NULL. The pair is never checked for order, so a
                ' To earlier than its From is stored as given.
                If Not paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                End If
                ' The scheduled consolidated date is independent of IsConsolidatedEInvoice further
                ' down. It is written or set to NULL only by its own Nothing test.
                If Not paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                Else
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                End If
                ' The eligible submit, request-reject and cancel windows below each follow the
                ' same pair pattern. Every bound is tested separately and none is compared with
                ' DocumentDate.
                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drM("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom
                Else
                    drM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    drM("EInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo
                Else
                    drM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    drM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                Else
                    drM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    drM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                Else
                    drM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    drM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                Else
                    drM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    drM("EInvoiceEligibleCancelDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom
                Else
                    drM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    drM("EInvoiceEligibleCancelDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo
                Else
                    drM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                End If
                ' IsConsolidatedEInvoice does not decide whether the consolidated date fields
                ' above were written. Those fields follow only their own Nothing tests, and this
                ' flag is copied as given.
                drM("IsConsolidatedEInvoice") = paramMyAcSupCreditNoteM.IsConsolidatedEInvoice
                drM("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber_Consolidated
                ' Supplier and buyer registration details are copied field by field. The _NRIC,
                ' _PASSPORT, _BRN and _ARMY columns are all written whatever RegType holds, so a
                ' caller may fill one of them, several, or none.
                drM("EInvoiceRegName_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegName_Supplier
                drM("EInvoiceRegName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegName_Buyer
                drM("EInvoiceRegTIN_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegTIN_Supplier
                drM("EInvoiceRegNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegNumber_Supplier
                drM("EInvoiceSupplierIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceSupplierIsMalaysian
                drM("EInvoiceSupplierRegType") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegType
                drM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                drM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                drM("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_BRN
                drM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                drM("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Supplier
                drM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                drM("EInvoiceRegEmail_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegEmail_Supplier
                drM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                drM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                drM("EInvoiceRegTIN_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegTIN_Buyer
                drM("EInvoiceRegNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegNumber_Buyer
                ' The buyer block mirrors the supplier block field for field. Neither party's
                ' details are read from a supplier or company master here; they come only from the
                ' model.
                drM("EInvoiceBuyerIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceBuyerIsMalaysian
                drM("EInvoiceBuyerRegType") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegType
                drM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                drM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                drM("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_BRN
                drM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                drM("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Buyer
                drM("EInvoiceRegEmail_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegEmail_Buyer
                ' Address lines, postal zone and city are stored as text. The state and country
                ' IDs are copied without lookup, so an unknown ID fails only if the database
                ' rejects it at Update.
                drM("EInvoiceAddressLine0_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Supplier
                drM("EInvoiceAddressLine1_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Supplier
                drM("EInvoiceAddressLine2_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Supplier
                drM("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Supplier
                drM("EInvoiceAddressCityName_Supplier") = paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Supplier
                drM("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Supplier
                drM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                drM("EInvoiceAddressLine0_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Buyer
                drM("EInvoiceAddressLine1_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Buyer
                drM("EInvoiceAddressLine2_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Buyer
                drM("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Buyer
                drM("EInvoiceAddressCityName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Buyer
                drM("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Buyer
                drM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Buyer
                drM("EInvoiceRegContactNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Supplier
                drM("EInvoiceRegContactNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Buyer
                ' The e-invoice version, document type ID and document number are taken from the
                ' model. None of them is generated here.
                drM("EInvoiceVersion") = paramMyAcSupCreditNoteM.EInvoiceVersion
                drM("AcEInvoiceDocumentTypeID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentTypeID
                drM("EInvoiceDocumentNumber") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber
                ' The original validation UUID and the cancel reason are stored as text only. This
                ' method does not look up the document that the UUID refers to.
                drM("EInvoiceValidationUUID_Original") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID_Original
                drM("EInvoiceCancelReason") = paramMyAcSupCreditNoteM.EInvoiceCancelReason
                drM("EInvoiceDate") = paramMyAcSupCreditNoteM.EInvoiceDate
                drM("EInvoiceDateTime") = paramMyAcSupCreditNoteM.EInvoiceDateTime
                drM("EInvoiceIssuerDigitalSignature") = paramMyAcSupCreditNoteM.EInvoiceIssuerDigitalSignature
                ' The e-invoice currency and rate are separate from AcCurrencyID and CurrencyRate
                ' in the accounting part of the row. Nothing here checks that the two pairs agree.
                drM("AcEInvoiceCurrencyID") = paramMyAcSupCreditNoteM.AcEInvoiceCurrencyID
                drM("EInvoiceCurrencyRate") = paramMyAcSupCreditNoteM.EInvoiceCurrencyRate
                drM("AcEInvoiceBillingFrequencyID") = paramMyAcSupCreditNoteM.AcEInvoiceBillingFrequencyID
                ' Billing period start and end follow the same Nothing-to-NULL rule as the dates
                ' above. They are not compared with AcEInvoiceBillingFrequencyID or with each
                ' other.
                If Not paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    drM("EInvoiceBillingPeriodStartDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate
                Else
                    drM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    drM("EInvoiceBillingPeriodEndDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate
                Else
                    drM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                End If
                ' The per-tax-type summary fields are copied directly. They are not aggregated
                ' from the lines' AcEInvoiceItemTaxTypeID or EInvoiceItemTaxAmount.
                drM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                drM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                drM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                drM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                drM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals are independent inputs. For example, excluding 100.00 and
                ' tax 6.00 do not produce an including-tax or payable amount of 106.00 here; each
                ' column stores only its own model value.
                drM("EInvoiceTotalExcludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalExcludingTax
                drM("EInvoiceTotalIncludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalIncludingTax
                drM("EInvoiceTotalNetAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalNetAmount
                drM("EInvoiceTotalDiscountValue") = paramMyAcSupCreditNoteM.EInvoiceTotalDiscountValue
                drM("EInvoiceTotalFeeChargeAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalFeeChargeAmount
                drM("EInvoiceTotalTaxAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalTaxAmount
                drM("EInvoiceTotalPayableAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalPayableAmount
                drM("EInvoiceRoundingAmount") = paramMyAcSupCreditNoteM.EInvoiceRoundingAmount
                ' The payment mode, supplier bank account and payment terms are passed through
                ' without validation.
                drM("AcEInvoicePaymentModeID") = paramMyAcSupCreditNoteM.AcEInvoicePaymentModeID
                drM("EInvoiceSupplierBankAccountNumber") = paramMyAcSupCreditNoteM.EInvoiceSupplierBankAccountNumber
                drM("EInvoicePaymentTerms") = paramMyAcSupCreditNoteM.EInvoicePaymentTerms
                ' The prepayment amount is written even when the prepayment dates below are
                ' Nothing and become NULL. The amount and the dates are not tied together in this
                ' method.
                drM("EInvoicePrePaymentAmount") = paramMyAcSupCreditNoteM.EInvoicePrePaymentAmount
                If Not paramMyAcSupCreditNoteM.EInvoicePrePaymentDate Is Nothing Then
                    drM("EInvoicePrePaymentDate") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDate
                Else
                    drM("EInvoicePrePaymentDate") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    drM("EInvoicePrePaymentDateTime") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime
                Else
                    drM("EInvoicePrePaymentDateTime") = DBNull.Value
                End If
                ' The prepayment and bill reference numbers are text copied from the model. They
                ' are not checked against any other document.
                drM("EInvoicePrePaymentReferenceNumber") = paramMyAcSupCreditNoteM.EInvoicePrePaymentReferenceNumber
                drM("EInvoiceBillReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceBillReferenceNumber
                ' The shipping-recipient fields below are written whatever
                ' EInvoiceIsShippingRecipientApplicable and EInvoiceIsBillingSameAsShipping hold.
                ' The flags are stored, but they do not gate any assignment.
                drM("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupCreditNoteM.EInvoiceIsShippingRecipientApplicable
                drM("EInvoiceIsBillingSameAsShipping") = paramMyAcSupCreditNoteM.EInvoiceIsBillingSameAsShipping
                drM("EInvoiceShippingRecipientName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientName
                drM("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine0
                drM("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine1
                drM("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine2
                drM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                drM("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressCityName
                drM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                drM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                drM("EInvoiceShippingRecipientTIN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientTIN
                drM("EInvoiceShippingRecipientRegNumber") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber
                drM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                drM("EInvoiceShippingRecipientRegType") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegType
                drM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                drM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                drM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                ' The customs form references, incoterms and trade-agreement fields are stored as
                ' text, exactly as given.
                drM("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormReferenceNumber
                drM("EInvoiceIncoterms") = paramMyAcSupCreditNoteM.EInvoiceIncoterms
                drM("EInvoiceFreeTradeAgreement") = paramMyAcSupCreditNoteM.EInvoiceFreeTradeAgreement
                drM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                drM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                ' The additional discount, additional fee and other-charges amounts are written
                ' even when EInvoiceOtherChargesIsEnabled is False. That flag does not clear or
                ' skip any of them.
                drM("EInvoiceAdditionalDiscountAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalDiscountAmount
                drM("EInvoiceAdditionalFeeAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalFeeAmount
                drM("EInvoiceOtherChargesIsEnabled") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesIsEnabled
                drM("EInvoiceOtherChargesAmount") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesAmount
                drM("EInvoiceOtherChargesReason") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesReason
                ' The submission and validation UUIDs are copied from the model. For a freshly
                ' imported note they hold whatever the caller set, and nothing here assigns them.
                drM("EInvoiceSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionUUID
                drM("EInvoiceValidationUUID") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID
                If Not paramMyAcSupCreditNoteM.EInvoiceValidationDateTime Is Nothing Then
                    drM("EInvoiceValidationDateTime") = paramMyAcSupCreditNoteM.EInvoiceValidationDateTime
                Else
                    drM("EInvoiceValidationDateTime") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceValidationDate Is Nothing Then
                    drM("EInvoiceValidationDate") = paramMyAcSupCreditNoteM.EInvoiceValidationDate
                Else
                    drM("EInvoiceValidationDate") = DBNull.Value
                End If
                ' The validation link and the submission document identifiers are stored as text.
                ' Nothing here checks their format.
                drM("EInvoiceValidationLink") = paramMyAcSupCreditNoteM.EInvoiceValidationLink
                drM("EInvoiceSubmissionDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentUUID
                drM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                ' The rejection flag and its error fields are all written unconditionally. The
                ' error columns are filled from the model even when
                ' EInvoiceSubmissionDocumentIsRejected is False.
                drM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                drM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                drM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                ' The submission request and response dates follow the Nothing-to-NULL rule. The
                ' matching By and Body fields next to them are copied directly, without that
                ' wrapper.
                If Not paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    drM("EInvoiceSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate
                Else
                    drM("EInvoiceSubmissionRequestDate") = DBNull.Value
                End If
                drM("EInvoiceSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBy
                ' The request and response body columns receive the model's text unchanged,
                ' however large it is. Any size limit is enforced only by the column in the
                ' database.
                drM("EInvoiceSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBody
                If Not paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    drM("EInvoiceSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate
                Else
                    drM("EInvoiceSubmissionResponseDate") = DBNull.Value
                End If
                drM("EInvoiceSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBy
                drM("EInvoiceSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBody
                ' The response error fields are written whatever the IsError flag holds. An error
                ' code can therefore be stored next to IsError False if the model carries both.
                drM("EInvoiceSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseIsError
                drM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorCode
                drM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                drM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                drM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorDetails
                ' The get-submission request and response fields repeat the submission pattern.
                ' Their dates become NULL when they are Nothing, and the other fields are copied
                ' as given.
                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    drM("EInvoiceGetSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate
                Else
                    drM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                End If
                drM("EInvoiceGetSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBy
                drM("EInvoiceGetSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBody
                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    drM("EInvoiceGetSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate
                Else
                    drM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                End If
                drM("EInvoiceGetSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBy
                drM("EInvoiceGetSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBody
                drM("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseIsError
                drM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                drM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                drM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                drM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                ' The get-submission output fields describe results held on the model. Nothing in
                ' this method fetches them or fills them in; the document count and UUIDs are
                ' stored as given.
                drM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                Else
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                End If
                drM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                drM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                drM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                drM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                drM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                drM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                ' The issued, received and validated output timestamps are each tested on their
                ' own. Any subset of them can be NULL.
                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                End If
                ' The output totals are not compared with the document's own totals above. A
                ' mismatch is stored without complaint.
                drM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                drM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                ' The output cancel and reject-request timestamps become NULL when they are
                ' Nothing. The status reason and user ID that follow are copied directly.
                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                Else
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                Else
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                End If
                drM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                ' The cancel request and response fields follow the same pattern as the submission
                ' blocks: the dates are wrapped to NULL and everything else is copied.
                If Not paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    drM("EInvoiceCancelRequestDate") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate
                Else
                    drM("EInvoiceCancelRequestDate") = DBNull.Value
                End If
                drM("EInvoiceCancelRequestBy") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBy
                drM("EInvoiceCancelRequestBody") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBody
                If Not paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    drM("EInvoiceCancelResponseDate") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate
                Else
                    drM("EInvoiceCancelResponseDate") = DBNull.Value
                End If
                drM("EInvoiceCancelResponseBy") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBy
                drM("EInvoiceCancelResponseBody") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBody
                drM("EInvoiceCancelResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseIsError
                drM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                drM("EInvoiceCancelResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorCode
                drM("EInvoiceCancelResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorMessage
                drM("EInvoiceCancelResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorTarget
                drM("EInvoiceCancelResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorDetails
                ' The process stamp, name and by fields and the log text are copied directly. Only
                ' the process start and end dates are converted to NULL when they are Nothing.
                drM("EInvoiceProcessStamp") = paramMyAcSupCreditNoteM.EInvoiceProcessStamp
                drM("EInvoiceProcessName") = paramMyAcSupCreditNoteM.EInvoiceProcessName
                drM("EInvoiceProcessBy") = paramMyAcSupCreditNoteM.EInvoiceProcessBy
                If Not paramMyAcSupCreditNoteM.EInvoiceProcessStartDate Is Nothing Then
                    drM("EInvoiceProcessStartDate") = paramMyAcSupCreditNoteM.EInvoiceProcessStartDate
                Else
                    drM("EInvoiceProcessStartDate") = DBNull.Value
                End If
                If Not paramMyAcSupCreditNoteM.EInvoiceProcessEndDate Is Nothing Then
                    drM("EInvoiceProcessEndDate") = paramMyAcSupCreditNoteM.EInvoiceProcessEndDate
                Else
                    drM("EInvoiceProcessEndDate") = DBNull.Value
                End If
                drM("EInvoiceProcessLog") = paramMyAcSupCreditNoteM.EInvoiceProcessLog

                ' The self-service URL and the three match fields are the last text fields on the
                ' header. They are stored exactly as the model holds them.
                drM("EInvoiceSEPSelfServiceUrl") = paramMyAcSupCreditNoteM.EInvoiceSEPSelfServiceUrl
                drM("EInvoiceMatchType") = paramMyAcSupCreditNoteM.EInvoiceMatchType
                drM("EInvoiceMatchDocumentNo") = paramMyAcSupCreditNoteM.EInvoiceMatchDocumentNo
                drM("EInvoiceMatchReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceMatchReferenceNumber

                ' The advance cost amounts and the calculation method are stored only. The method
                ' is not applied here to compute either amount.
                drM("DocumentItemAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemAdvanceCostAmount
                drM("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalAdvanceCostAmount
                drM("AdvanceCostCalculationMethod") = paramMyAcSupCreditNoteM.AdvanceCostCalculationMethod

                ' Adding the row marks it Added, and sdaM.Update sends an INSERT only for rows in
                ' that state. A row built with NewRow but never added is ignored by Update.
                dtM.Rows.Add(drM)

                ' One line row is built for each item in paramMyAcSupCreditNoteD, in list order.
                ' If the list is Nothing, For Each throws NullReferenceException here, and the
                ' Catch turns it into a False result with the header not yet sent.
                For Each myAcSupCreditNoteD In paramMyAcSupCreditNoteD
                    ' drD is declared inside the loop, so every item gets a fresh row from NewRow.
                    ' Adding one row object to dtD twice would throw ArgumentException, so each
                    ' line needs its own row.
                    Dim drD As DataRow
                    drD = dtD.NewRow

                    ' The line key is also taken from the model as given. Nothing here generates
                    ' it or checks whether it repeats within the list.
                    drD("AcSupCreditNoteDID") = myAcSupCreditNoteD.AcSupCreditNoteDID
                    ' The header link is copied from each line object as it is given. This method
                    ' never sets it from paramMyAcSupCreditNoteM.AcSupCreditNoteMID. The lines
                    ' belong to this header only if the values passed in already match it.
                    drD("AcSupCreditNoteMID") = myAcSupCreditNoteD.AcSupCreditNoteMID
                    ' ItemNo and ItemDisplaySeq are copied and never renumbered. Lines passed in
                    ' with ItemNo 1, 1, 3 are inserted with exactly those numbers, in list order.
                    drD("ItemNo") = myAcSupCreditNoteD.ItemNo
                    drD("ItemDisplaySeq") = myAcSupCreditNoteD.ItemDisplaySeq
                    ' Each line writes its own AcCompanyID. It is not overwritten with the
                    ' header's value.
                    drD("AcCompanyID") = myAcSupCreditNoteD.AcCompanyID
                    ' The stock and unit-of-measure IDs are copied without lookup. An unknown ID
                    ' is caught only by the database, at sdaD.Update.
                    drD("AcStockID") = myAcSupCreditNoteD.AcStockID
                    drD("AcStockUOMID") = myAcSupCreditNoteD.AcStockUOMID
                    ' Price, quantity and gross total are three separate inputs. For example,
                    ' quantity 3 at unit price 10.00 with ItemGrossTotal 25.00 stores 25.00; the
                    ' method does not compute 30.00.
                    drD("ItemUnitPrice") = myAcSupCreditNoteD.ItemUnitPrice
                    drD("ItemQuantity") = myAcSupCreditNoteD.ItemQuantity
                    drD("ItemGrossTotal") = myAcSupCreditNoteD.ItemGrossTotal
                    ' Line fields that may be Nothing are mapped to DBNull.Value through If.
                    ' Fields without this wrapper are written exactly as they come.
                    drD("ItemDiscountType") = If(myAcSupCreditNoteD.ItemDiscountType Is Nothing, DBNull.Value, myAcSupCreditNoteD.ItemDiscountType)
                    ' The line discount, tax input, tax amount and total price are stored as
                    ' given. No line total is derived from the gross total minus the discount
                    ' here.
                    drD("ItemDiscountAmount") = myAcSupCreditNoteD.ItemDiscountAmount
                    drD("ItemTaxInput") = myAcSupCreditNoteD.ItemTaxInput
                    drD("ItemTaxAmount") = myAcSupCreditNoteD.ItemTaxAmount
                    drD("ItemTotalPrice") = myAcSupCreditNoteD.ItemTotalPrice
                    ' Each line's rate is written from the line object, separately from the header
                    ' CurrencyRate. Nothing here checks that the two agree.
                    drD("ItemCurrencyRate") = myAcSupCreditNoteD.ItemCurrencyRate
                    ' The line local amounts are not converted using ItemCurrencyRate. For
                    ' example, ItemTotalPrice 50.00 at rate 4.0 does not make ItemLocalTotalPrice
                    ' 200.00 unless the model already holds 200.00.
                    drD("ItemLocalGrossTotal") = myAcSupCreditNoteD.ItemLocalGrossTotal
                    drD("ItemLocalDiscountAmount") = myAcSupCreditNoteD.ItemLocalDiscountAmount
                    drD("ItemLocalTaxAmount") = myAcSupCreditNoteD.ItemLocalTaxAmount
                    drD("ItemLocalTotalPrice") = myAcSupCreditNoteD.ItemLocalTotalPrice
                    ' Only Nothing becomes NULL under this wrapper. An empty string is not
                    ' Nothing, so a remark of "" is stored as empty text rather than NULL.
                    drD("ItemRemark1") = If(myAcSupCreditNoteD.ItemRemark1 Is Nothing, DBNull.Value, myAcSupCreditNoteD.ItemRemark1)
                    drD("ItemRemark2") = If(myAcSupCreditNoteD.ItemRemark2 Is Nothing, DBNull.Value, myAcSupCreditNoteD.ItemRemark2)
                    ' MatchIsActive and MatchItemNo are written directly. MatchType and
                    ' MatchDocumentNo go through the Nothing-to-NULL wrapper. The match is not
                    ' checked against any existing document.
                    drD("MatchIsActive") = myAcSupCreditNoteD.MatchIsActive
                    drD("MatchType") = If(myAcSupCreditNoteD.MatchType Is Nothing, DBNull.Value, myAcSupCreditNoteD.MatchType)
                    drD("MatchDocumentNo") = If(myAcSupCreditNoteD.MatchDocumentNo Is Nothing, DBNull.Value, myAcSupCreditNoteD.MatchDocumentNo)
                    drD("MatchItemNo") = myAcSupCreditNoteD.MatchItemNo
                    ' SupplierSKU has no Nothing wrapper and is written exactly as the line object
                    ' holds it.
                    drD("SupplierSKU") = myAcSupCreditNoteD.SupplierSKU
                    drD("CreateBy") = If(myAcSupCreditNoteD.CreateBy Is Nothing, DBNull.Value, myAcSupCreditNoteD.CreateBy)
                    ' The If operator evaluates only the branch it picks. So CreateDate.Value is
                    ' read only when CreateDate has a value; reading .Value on an empty Nullable
                    ' would throw InvalidOperationException. EditDate two lines down depends on
                    ' the same rule.
                    drD("CreateDate") = If(myAcSupCreditNoteD.CreateDate Is Nothing, DBNull.Value, myAcSupCreditNoteD.CreateDate.Value)
                    drD("EditBy") = If(myAcSupCreditNoteD.EditBy Is Nothing, DBNull.Value, myAcSupCreditNoteD.EditBy)
                    drD("EditDate") = If(myAcSupCreditNoteD.EditDate Is Nothing, DBNull.Value, myAcSupCreditNoteD.EditDate.Value)
                    ' The line Stamp and AcLocationID are copied from the line object. Neither is
                    ' taken from the header row built above.
                    drD("Stamp") = myAcSupCreditNoteD.Stamp
                    drD("AcLocationID") = myAcSupCreditNoteD.AcLocationID
                    ' AcTaxID becomes NULL only when it is Nothing. An empty string is stored as
                    ' empty text.
                    drD("AcTaxID") = If(myAcSupCreditNoteD.AcTaxID Is Nothing, DBNull.Value, myAcSupCreditNoteD.AcTaxID)

                    ' The line GST flags and percent are stored as data. They are not used here to
                    ' derive the WithGST and WithoutGST prices that follow.
                    drD("ItemIsGSTInclusive") = myAcSupCreditNoteD.ItemIsGSTInclusive
                    drD("ItemIsCapitalGoods") = myAcSupCreditNoteD.ItemIsCapitalGoods
                    drD("ItemGSTPercent") = myAcSupCreditNoteD.ItemGSTPercent
                    drD("ItemUnitPriceInput") = myAcSupCreditNoteD.ItemUnitPriceInput
                    ' The with-GST and without-GST variants are independent inputs. For example, a
                    ' without-GST price of 100.00 at 6 percent does not make ItemUnitPriceWithGST
                    ' 106.00 in this method.
                    drD("ItemUnitPriceWithGST") = myAcSupCreditNoteD.ItemUnitPriceWithGST
                    drD("ItemUnitPriceWithoutGST") = myAcSupCreditNoteD.ItemUnitPriceWithoutGST
                    drD("ItemGrossTotalWithGST") = myAcSupCreditNoteD.ItemGrossTotalWithGST
                    drD("ItemGrossTotalWithoutGST") = myAcSupCreditNoteD.ItemGrossTotalWithoutGST
                    drD("ItemDiscountAmountWithGST") = myAcSupCreditNoteD.ItemDiscountAmountWithGST
                    drD("ItemDiscountAmountWithoutGST") = myAcSupCreditNoteD.ItemDiscountAmountWithoutGST
                    drD("ItemTotalPriceWithGST") = myAcSupCreditNoteD.ItemTotalPriceWithGST
                    drD("ItemTotalPriceWithoutGST") = myAcSupCreditNoteD.ItemTotalPriceWithoutGST
                    drD("ItemGSTAmount") = myAcSupCreditNoteD.ItemGSTAmount

                    ' ItemLocalGSTAmount is copied as given, like the other local amounts. It is
                    ' not computed from ItemGSTAmount and the line rate.
                    drD("ItemLocalGSTAmount") = myAcSupCreditNoteD.ItemLocalGSTAmount

                    drD("ItemLocalGrossTotalWithGST") = myAcSupCreditNoteD.ItemLocalGrossTotalWithGST
                    drD("ItemLocalGrossTotalWithoutGST") = myAcSupCreditNoteD.ItemLocalGrossTotalWithoutGST
                    drD("ItemLocalDiscountAmountWithGST") = myAcSupCreditNoteD.ItemLocalDiscountAmountWithGST
                    drD("ItemLocalDiscountAmountWithoutGST") = myAcSupCreditNoteD.ItemLocalDiscountAmountWithoutGST
                    drD("ItemLocalTotalPriceWithGST") = myAcSupCreditNoteD.ItemLocalTotalPriceWithGST
                    drD("ItemLocalTotalPriceWithoutGST") = myAcSupCreditNoteD.ItemLocalTotalPriceWithoutGST
                    ' The line account numbers, department and job are copied from each line. They
                    ' can differ from the header's AccountNo fields and from each other.
                    drD("AccountNoItem") = myAcSupCreditNoteD.AccountNoItem
                    drD("AccountNoGST") = myAcSupCreditNoteD.AccountNoGST
                    drD("AcAccountDepartmentID") = myAcSupCreditNoteD.AcAccountDepartmentID
                    drD("AcAccountJobID") = myAcSupCreditNoteD.AcAccountJobID

                    ' The line adjustment and system GST amounts are stored side by side. Neither
                    ' is computed from the other.
                    drD("ItemGSTAdjustmentAmount") = myAcSupCreditNoteD.ItemGSTAdjustmentAmount
                    drD("ItemGSTSystemAmount") = myAcSupCreditNoteD.ItemGSTSystemAmount
                    drD("ItemLocalGSTAdjustmentAmount") = myAcSupCreditNoteD.ItemLocalGSTAdjustmentAmount
                    drD("ItemLocalGSTSystemAmount") = myAcSupCreditNoteD.ItemLocalGSTSystemAmount

                    ' The deferred GST account is written directly. The tariff ID, barcode and
                    ' third remark that follow use the Nothing-to-NULL wrapper.
                    drD("AccountNoDeferredGST") = myAcSupCreditNoteD.AccountNoDeferredGST
                    drD("AcTariffID") = If(myAcSupCreditNoteD.AcTariffID Is Nothing, DBNull.Value, myAcSupCreditNoteD.AcTariffID)
                    drD("StockBarcode") = If(myAcSupCreditNoteD.StockBarcode Is Nothing, DBNull.Value, myAcSupCreditNoteD.StockBarcode)
                    drD("ItemRemark3") = If(myAcSupCreditNoteD.ItemRemark3 Is Nothing, DBNull.Value, myAcSupCreditNoteD.ItemRemark3)

                    ' The classification ID becomes NULL when it is Nothing. The e-invoice
                    ' description, unit price and tax type that follow are copied directly.
                    drD("AcEInvoiceItemClassificationID") = If(myAcSupCreditNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myAcSupCreditNoteD.AcEInvoiceItemClassificationID)
                    drD("EInvoiceItemDescription") = myAcSupCreditNoteD.EInvoiceItemDescription
                    drD("EInvoiceItemUnitPrice") = myAcSupCreditNoteD.EInvoiceItemUnitPrice
                    drD("AcEInvoiceItemTaxTypeID") = myAcSupCreditNoteD.AcEInvoiceItemTaxTypeID
                    ' The tax rate and tax amount are stored separately. For example, rate 6 on a
                    ' subtotal of 100.00 is not turned into a tax amount of 6.00 here.
                    drD("EInvoiceItemTaxRate") = myAcSupCreditNoteD.EInvoiceItemTaxRate
                    drD("EInvoiceItemTaxAmount") = myAcSupCreditNoteD.EInvoiceItemTaxAmount
                    drD("EInvoiceItemTaxExemptionDetails") = If(myAcSupCreditNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myAcSupCreditNoteD.EInvoiceItemTaxExemptionDetails)
                    drD("EInvoiceItemAmountExemptedFromTax") = myAcSupCreditNoteD.EInvoiceItemAmountExemptedFromTax
                    drD("EInvoiceItemSubTotal") = myAcSupCreditNoteD.EInvoiceItemSubTotal
                    drD("EInvoiceItemTotalExcludingTax") = myAcSupCreditNoteD.EInvoiceItemTotalExcludingTax
                    ' EInvoiceItemQuantity is not compared with ItemQuantity, and
                    ' EInvoiceItemMeasurement is not compared with AcStockUOMID. Each pair is
                    ' stored as given.
                    drD("EInvoiceItemQuantity") = myAcSupCreditNoteD.EInvoiceItemQuantity
                    drD("EInvoiceItemMeasurement") = If(myAcSupCreditNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myAcSupCreditNoteD.EInvoiceItemMeasurement)
                    ' The discount and fee-charge rates sit next to their amounts, and no amount
                    ' is computed from a rate here.
                    drD("EInvoiceItemDiscountRate") = myAcSupCreditNoteD.EInvoiceItemDiscountRate
                    drD("EInvoiceItemDiscountAmount") = myAcSupCreditNoteD.EInvoiceItemDiscountAmount
                    drD("EInvoiceItemFeeChargeRate") = myAcSupCreditNoteD.EInvoiceItemFeeChargeRate
                    drD("EInvoiceItemFeeChargeAmount") = myAcSupCreditNoteD.EInvoiceItemFeeChargeAmount
                    ' The product tariff code and origin country ID use the Nothing-to-NULL
                    ' wrapper, so only Nothing becomes NULL.
                    drD("EInvoiceItemProductTariffCode") = If(myAcSupCreditNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myAcSupCreditNoteD.EInvoiceItemProductTariffCode)
                    drD("AcEInvoiceItemOriginCountryID") = If(myAcSupCreditNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myAcSupCreditNoteD.AcEInvoiceItemOriginCountryID)

                    ' The line advance cost amounts are the last line fields. They are not summed
                    ' into the header's DocumentItemAdvanceCostAmount.
                    drD("ItemAdvanceCostAmount") = myAcSupCreditNoteD.ItemAdvanceCostAmount
                    drD("ItemLocalAdvanceCostAmount") = myAcSupCreditNoteD.ItemLocalAdvanceCostAmount

                    ' Each line row is added in the Added state, so sdaD.Update inserts every one
                    ' of them.
                    dtD.Rows.Add(drD)
                Next

                ' Header rows go first and line rows follow on the next line. The two Update calls
                ' run one after the other in one transaction. If the line insert throws, the
                ' transaction is disposed without Commit and the header row is rolled back. Within
                ' one table, Update stops at the first row that fails and throws, and that
                ' exception is caught below.
                con.Open()
                ' BeginTransaction requires the open connection from the line above. The Using
                ' block disposes the transaction on every exit. If Commit has not run by then,
                ' disposal rolls back whatever the Update calls inserted.
                Using sqlTran As SqlClient.SqlTransaction = con.BeginTransaction()
                    ' When sdaM.Update runs, the command builder gives its generated INSERT the
                    ' connection and transaction of the adapter's SelectCommand. Without this
                    ' assignment, the INSERT would run on a connection with a pending local
                    ' transaction but no Transaction of its own, and SqlClient throws
                    ' InvalidOperationException in that case.
                    sdaM.SelectCommand.Transaction = sqlTran
                    ' The same assignment for the line adapter puts the line INSERTs inside
                    ' sqlTran, so they commit or roll back together with the header.
                    sdaD.SelectCommand.Transaction = sqlTran
                    ' Update inserts the one Added header row through the builder's INSERT. On
                    ' success the row's state is accepted, so calling Update again on dtM would
                    ' send nothing.
                    sdaM.Update(dtM)
                    ' If paramMyAcSupCreditNoteD is empty, dtD has no rows and this call sends
                    ' nothing. The header is still saved on its own.
                    sdaD.Update(dtD)
                    ' Commit is reached only after both Update calls return. An exception from
                    ' either one skips it, and the disposal of sqlTran then undoes both tables'
                    ' inserts.
                    sqlTran.Commit()
                End Using

            End Using

            ' This line is reached only after both Update calls return without throwing. True
            ' therefore means the header and every line were sent as inserts.
            DoSaveToDatabase = True

        Catch ex As Exception
            ' Only the exception message is kept; the stack trace and inner exception are dropped.
            ' paramError is assigned only on failure, so on success it keeps whatever value the
            ' caller passed in. Errors from building rows, from Fill, and from either Update all
            ' end up here.
            paramError = ex.Message
            ' The result is already False at this point, because True is assigned only as the last
            ' statement of the Try. The assignment keeps the failure result explicit.
            DoSaveToDatabase = False
        End Try

    End Function


End Class

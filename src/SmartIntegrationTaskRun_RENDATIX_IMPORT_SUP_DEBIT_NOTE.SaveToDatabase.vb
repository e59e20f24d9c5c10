Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraSpreadsheet.Commands
Imports ValbeRo.EldeNix.DynaMod

Imports System.Data.SqlClient
Imports System.Data.Common
Imports ValbeRo.EldeNix.DataLayer
Imports System.IO
Imports FlexCel.Core
Imports FlexCel.XlsAdapter

Imports ValbeRo.EldeNix.DynaMod.Models

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Builds one header row and one row per detail item in empty in-memory tables shaped from the
    ''' database. It then inserts them with adapters whose commands are derived from those tables.
    ''' Returns True only when both inserts complete without an exception. On any exception it
    ''' returns False and writes the exception message to paramError. Otherwise paramError keeps the
    ''' value the caller passed in.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupDebitNoteM As ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM, ByRef paramMyAcSupDebitNoteD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD), ByRef paramError As String, ByRef paramAcSupDebitNoteMFromExcel As DataTable) As Boolean
        ' The result starts as False and becomes True in one place only, after the Using block has
        ' ended without an exception. A True result therefore means both Update calls and the
        ' commit returned without throwing.
        Dim mySuccess As Boolean = False

        ' The Try also covers creating the connection. A bad connection string, an unreachable
        ' server or a missing table all end in the Catch, with their message in paramError, and do
        ' not escape to the caller.
        Try
            ' The condition 1 = 2 never matches, so Fill returns no rows but still gives each
            ' DataTable the table's columns. SqlCommandBuilder reads this same SELECT to build the
            ' INSERT, so it has to stay a plain query over one table.
            Dim strSQLM As String = "SELECT * FROM AcSupDebitNoteM WHERE 1 = 2"
            ' The detail query follows the header query's pattern: no rows, the full column list,
            ' and a single-table SELECT that the builder can turn into an INSERT for
            ' AcSupDebitNoteD.
            Dim strSQLD As String = "SELECT * FROM AcSupDebitNoteD WHERE 1 = 2"

            ' The adapters and tables are declared before the Using so their names exist across
            ' the whole Try. They are created and used only inside the Using, and nothing reads
            ' them after the connection is disposed.
            Dim objAdapterM As SqlDataAdapter
            Dim objAdapterD As SqlDataAdapter
            Dim objTableM As DataTable
            Dim objTableD As DataTable

            ' The Using block disposes the connection on normal exit and on exception alike, so a
            ' failed save does not leave it open.
            Using connection As New SqlConnection(myDBConnection.DBConnectionString)
                ' Both adapters are built on this one connection object. That is what lets the
                ' single transaction opened later cover the header insert and the detail inserts.
                ' An adapter on a separate connection could not join that transaction.
                objAdapterM = New SqlDataAdapter(strSQLM, connection)
                ' The builder produces the adapter's INSERT command from the SELECT above when
                ' Update runs. Every row below is a new row, so only inserts are issued and no
                ' update or delete command is used.
                Dim objCommandBuilderM As New SqlCommandBuilder(objAdapterM)
                ' The detail adapter and its builder are set up the same way as the header pair.
                ' Each builder is tied to its own adapter and generates commands only for that
                ' adapter's table.
                objAdapterD = New SqlDataAdapter(strSQLD, connection)
                Dim objCommandBuilderD As New SqlCommandBuilder(objAdapterD)

                ' The DataTable name is only a label. The table the INSERT targets comes from the
                ' SELECT text, not from this name.
                objTableM = New DataTable("AcSupDebitNoteM")
                ' Fill opens the connection when it is closed and closes it again after each call.
                ' It is opened explicitly before the two Update calls so both run in one
                ' transaction.
                objAdapterM.Fill(objTableM)

                ' The detail table is filled the same way. The connection is still closed here, so
                ' this Fill opens and closes it again on its own. Two short round trips therefore
                ' happen before any row is built.
                objTableD = New DataTable("AcSupDebitNoteD")
                objAdapterD.Fill(objTableD)

                ' Every name used below must exist as a column loaded by Fill. A name that is
                ' missing throws an ArgumentException that lands in the Catch. Because this
                ' happens before either Update runs, nothing is saved in that case.
                Dim objRowM As DataRow = objTableM.NewRow()


                ' The header key comes from the caller and is not generated here. The detail rows
                ' rely on it matching their own AcSupDebitNoteMID.
                objRowM("AcSupDebitNoteMID") = paramMyAcSupDebitNoteM.AcSupDebitNoteMID
                ' Supplier and location keys are copied straight from the model. Nothing in this
                ' method checks that the supplier or location exists.
                objRowM("AcSupplierID") = paramMyAcSupDebitNoteM.AcSupplierID
                objRowM("AcLocationID") = paramMyAcSupDebitNoteM.AcLocationID
                ' Each assignment converts the value to the type of the column that Fill loaded. A
                ' value that cannot be converted throws before any Update, so the save fails with
                ' nothing written.
                objRowM("DocumentDate") = paramMyAcSupDebitNoteM.DocumentDate

                ' A term that is Nothing or an empty string is stored as "CASH", so AcTermID is
                ' never saved empty.
                objRowM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupDebitNoteM.AcTermID), "CASH", paramMyAcSupDebitNoteM.AcTermID)

                ' The supplier's delivery order and invoice numbers are written as given. No
                ' duplicate check is made here, so importing the same document twice is stopped
                ' only if the database itself refuses the row.
                objRowM("SupplierDONumber") = paramMyAcSupDebitNoteM.SupplierDONumber
                objRowM("SupplierInvoiceNumber") = paramMyAcSupDebitNoteM.SupplierInvoiceNumber
                ' The item totals on the header are stored as the caller computed them, and
                ' nothing here sums the detail rows. For example, two lines with ItemTotalPrice 40
                ' and 60 do not force DocumentItemTotalPrice to 100; the header keeps whatever
                ' value the model holds.
                objRowM("DocumentItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentItemGrossTotal
                objRowM("DocumentItemDiscountTotal") = paramMyAcSupDebitNoteM.DocumentItemDiscountTotal
                objRowM("DocumentItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentItemTaxTotal
                objRowM("DocumentItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentItemTotalPrice
                ' The document-level discount type and amount are copied as a pair. This method
                ' does not check that the amount fits the type.
                objRowM("DocumentDiscountType") = paramMyAcSupDebitNoteM.DocumentDiscountType
                objRowM("DocumentDiscountAmount") = paramMyAcSupDebitNoteM.DocumentDiscountAmount
                ' Net amount, cent balance and final amount are also taken as given. Any rounding
                ' between them must already have been done by the caller.
                objRowM("DocumentNetAmount") = paramMyAcSupDebitNoteM.DocumentNetAmount
                objRowM("DocumentCentBalance") = paramMyAcSupDebitNoteM.DocumentCentBalance
                objRowM("DocumentFinalAmount") = paramMyAcSupDebitNoteM.DocumentFinalAmount
                ' The currency and its rate are stored side by side, but this method never applies
                ' the rate to any amount.
                objRowM("AcCurrencyID") = paramMyAcSupDebitNoteM.AcCurrencyID
                objRowM("CurrencyRate") = paramMyAcSupDebitNoteM.CurrencyRate
                ' Local-currency figures are copied, not derived. With DocumentFinalAmount 100 and
                ' CurrencyRate 4, the row gets 400 in DocumentLocalFinalAmount only if the model's
                ' DocumentLocalFinalAmount already holds 400.
                objRowM("DocumentLocalItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemTaxTotal
                objRowM("DocumentLocalItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentLocalItemTotalPrice
                objRowM("DocumentLocalDiscountAmount") = paramMyAcSupDebitNoteM.DocumentLocalDiscountAmount
                objRowM("DocumentLocalNetAmount") = paramMyAcSupDebitNoteM.DocumentLocalNetAmount
                objRowM("DocumentLocalCentBalance") = paramMyAcSupDebitNoteM.DocumentLocalCentBalance
                objRowM("DocumentLocalFinalAmount") = paramMyAcSupDebitNoteM.DocumentLocalFinalAmount

                ' The link to a supplier invoice is written as the model holds it. This method
                ' does not look up the invoice it points to.
                objRowM("AcSupInvoiceMID") = paramMyAcSupDebitNoteM.AcSupInvoiceMID
                ' Reason, reference number and remark are free text copied with no Nothing check.
                ' The detail remarks further down, by contrast, are turned into DBNull when they
                ' are Nothing.
                objRowM("DocumentReason") = paramMyAcSupDebitNoteM.DocumentReason
                objRowM("RefDocumentNo") = paramMyAcSupDebitNoteM.RefDocumentNo
                objRowM("DocumentRemark") = paramMyAcSupDebitNoteM.DocumentRemark
                ' The four extra remarks are copied one to one with no trimming or length check in
                ' this method.
                objRowM("ExtraRemark1") = paramMyAcSupDebitNoteM.ExtraRemark1
                objRowM("ExtraRemark2") = paramMyAcSupDebitNoteM.ExtraRemark2
                objRowM("ExtraRemark3") = paramMyAcSupDebitNoteM.ExtraRemark3
                objRowM("ExtraRemark4") = paramMyAcSupDebitNoteM.ExtraRemark4

                objRowM("DocumentNote") = paramMyAcSupDebitNoteM.DocumentNote
                ' The cancel flag is copied from the model. This method does not force a new row
                ' to be uncancelled.
                objRowM("IsCancel") = paramMyAcSupDebitNoteM.IsCancel
                ' Header audit fields are written directly. They do not get the Nothing-to-DBNull
                ' substitution that the detail loop applies to its CreateBy, CreateDate, EditBy
                ' and EditDate.
                objRowM("CreateBy") = paramMyAcSupDebitNoteM.CreateBy
                objRowM("CreateDate") = paramMyAcSupDebitNoteM.CreateDate
                objRowM("EditBy") = paramMyAcSupDebitNoteM.EditBy
                objRowM("EditDate") = paramMyAcSupDebitNoteM.EditDate
                ' Stamp is copied from the header model as is, and each detail row later copies
                ' its own Stamp from its detail item. The two are not tied together here.
                objRowM("Stamp") = paramMyAcSupDebitNoteM.Stamp

                objRowM("ImportDeclarationNumber") = paramMyAcSupDebitNoteM.ImportDeclarationNumber

                ' The header takes its company from the header model, and each detail row takes
                ' its company from its own item. The two can differ unless the caller keeps them
                ' equal.
                objRowM("AcCompanyID") = paramMyAcSupDebitNoteM.AcCompanyID
                ' IsEnableGST is stored but not consulted. The GST totals below are written
                ' whether the flag is on or off.
                objRowM("IsEnableGST") = paramMyAcSupDebitNoteM.IsEnableGST
                objRowM("DocumentItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithGST
                objRowM("DocumentItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithoutGST
                objRowM("DocumentItemDiscountAmountWithGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithGST
                objRowM("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST
                objRowM("DocumentItemTotalPriceWithGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithGST
                objRowM("DocumentItemTotalPriceWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST
                objRowM("DocumentItemGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAmount
                objRowM("DocumentItemLocalGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAmount

                ' The local gross and discount totals, with and without GST, are copied too. As
                ' with the other local figures, no conversion through CurrencyRate happens here.
                objRowM("DocumentLocalItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotal
                objRowM("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithGST
                objRowM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                objRowM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                objRowM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST

                ' Account numbers, department and job are copied for the header. The detail loop
                ' copies its own department and job for each item, and nothing here fills one from
                ' the other.
                objRowM("AccountNoTrade") = paramMyAcSupDebitNoteM.AccountNoTrade
                objRowM("AcAccountDepartmentID") = paramMyAcSupDebitNoteM.AcAccountDepartmentID
                objRowM("AcAccountJobID") = paramMyAcSupDebitNoteM.AcAccountJobID
                objRowM("AccountNoDiscount") = paramMyAcSupDebitNoteM.AccountNoDiscount
                objRowM("AccountNoTax") = paramMyAcSupDebitNoteM.AccountNoTax
                ' GSTDocumentDate is assigned directly, with no Nothing check, unlike the optional
                ' e-invoice dates further down.
                objRowM("IsDeferredGST") = paramMyAcSupDebitNoteM.IsDeferredGST
                objRowM("GSTDocumentDate") = paramMyAcSupDebitNoteM.GSTDocumentDate
                ' The GST adjustment and system amounts, both document and local, are written as
                ' given. No difference between them is computed here.
                objRowM("DocumentItemGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAdjustmentAmount
                objRowM("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount
                objRowM("DocumentItemGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTSystemAmount
                objRowM("DocumentItemLocalGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTSystemAmount
                ' The purchase group and the SST exemption certificate number are copied as single
                ' values from the model.
                objRowM("AcPurchaseGroupMID") = paramMyAcSupDebitNoteM.AcPurchaseGroupMID
                objRowM("SSTExemptionCertNumber") = paramMyAcSupDebitNoteM.SSTExemptionCertNumber
                ' These enable flags are stored only. No branch in this method depends on them, so
                ' the e-invoice columns below are written whether IsEnableEInvoiceMYS is set or
                ' not.
                objRowM("IsEnableSVT") = paramMyAcSupDebitNoteM.IsEnableSVT
                objRowM("IsEnableSLT") = paramMyAcSupDebitNoteM.IsEnableSLT
                objRowM("IsEnableEInvoiceMYS") = paramMyAcSupDebitNoteM.IsEnableEInvoiceMYS
                ' The e-invoice flow and status IDs come from the model, so the caller decides the
                ' row's starting state, not this method.
                objRowM("AcEInvoiceDocumentFlowID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentFlowID
                objRowM("AcEInvoiceDocumentStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentStatusID
                objRowM("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' An unset date is written as DBNull.Value so the column is stored as SQL NULL.
                ' The same check is repeated for each optional date below.
                If (paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing) Then
                    objRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    ' When the Nullable has a value, boxing it into the row's Object slot stores
                    ' the underlying date rather than the Nullable wrapper. The column therefore
                    ' receives a plain date.
                    objRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If (paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing) Then
                    objRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    objRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If (paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing) Then
                    objRowM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    objRowM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                ' Each From and To pair is checked and written on its own, and nothing compares
                ' them. A From later than its To is stored as given, and one end can be NULL while
                ' the other holds a date.
                If (paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing) Then
                    objRowM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    objRowM("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing) Then
                    objRowM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    objRowM("EInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing) Then
                    objRowM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    objRowM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing) Then
                    objRowM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    objRowM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing) Then
                    objRowM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    objRowM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing) Then
                    objRowM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    objRowM("EInvoiceEligibleCancelDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing) Then
                    objRowM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    objRowM("EInvoiceEligibleCancelDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo
                End If
                ' The consolidated flag and the consolidated document number are copied
                ' independently. Setting the flag does not require a number here, and the
                ' consolidated date range above is not checked against it.
                objRowM("IsConsolidatedEInvoice") = paramMyAcSupDebitNoteM.IsConsolidatedEInvoice
                objRowM("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber_Consolidated
                ' Supplier and buyer registration fields fill separate _Supplier and _Buyer
                ' columns from the model. Nothing copies the header's supplier record into them.
                objRowM("EInvoiceRegName_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegName_Supplier
                objRowM("EInvoiceRegName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegName_Buyer
                objRowM("EInvoiceRegTIN_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegTIN_Supplier
                objRowM("EInvoiceRegNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegNumber_Supplier
                ' The supplier registration type and all four registration-number columns are
                ' written, whatever type is set. This method neither picks one of them nor blanks
                ' the others based on EInvoiceSupplierRegType.
                objRowM("EInvoiceSupplierIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceSupplierIsMalaysian
                objRowM("EInvoiceSupplierRegType") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegType
                objRowM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                objRowM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                objRowM("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_BRN
                objRowM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                objRowM("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegSSTNumber_Supplier
                objRowM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                objRowM("EInvoiceRegEmail_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegEmail_Supplier
                objRowM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                objRowM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                objRowM("EInvoiceRegTIN_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegTIN_Buyer
                objRowM("EInvoiceRegNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegNumber_Buyer
                ' The buyer's registration type and numbers follow the same rule as the
                ' supplier's: every column is stored exactly as the model holds it.
                objRowM("EInvoiceBuyerIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceBuyerIsMalaysian
                objRowM("EInvoiceBuyerRegType") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegType
                objRowM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                objRowM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                objRowM("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_BRN
                objRowM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                objRowM("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegSSTNumber_Buyer
                objRowM("EInvoiceRegEmail_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegEmail_Buyer
                ' Supplier and buyer addresses are copied line by line, with postal zone, city,
                ' state ID and country ID. No part is combined with another or checked for
                ' completeness.
                objRowM("EInvoiceAddressLine0_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine0_Supplier
                objRowM("EInvoiceAddressLine1_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine1_Supplier
                objRowM("EInvoiceAddressLine2_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine2_Supplier
                objRowM("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressPostalZone_Supplier
                objRowM("EInvoiceAddressCityName_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressCityName_Supplier
                objRowM("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_Supplier
                objRowM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_Supplier
                objRowM("EInvoiceAddressLine0_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine0_Buyer
                objRowM("EInvoiceAddressLine1_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine1_Buyer
                objRowM("EInvoiceAddressLine2_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine2_Buyer
                objRowM("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressPostalZone_Buyer
                objRowM("EInvoiceAddressCityName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressCityName_Buyer
                objRowM("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_Buyer
                objRowM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_Buyer
                ' Contact numbers for both parties are copied as text, with no format check in
                ' this method.
                objRowM("EInvoiceRegContactNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegContactNumber_Supplier
                objRowM("EInvoiceRegContactNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegContactNumber_Buyer
                ' Version, document type and e-invoice document number are written as given. The
                ' number is not generated here, and nothing ties it to the header's own document
                ' fields.
                objRowM("EInvoiceVersion") = paramMyAcSupDebitNoteM.EInvoiceVersion
                objRowM("AcEInvoiceDocumentTypeID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentTypeID
                objRowM("EInvoiceDocumentNumber") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber
                ' The original validation UUID is copied like any other text field. This method
                ' does not require it to be set.
                objRowM("EInvoiceValidationUUID_Original") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID_Original
                objRowM("EInvoiceCancelReason") = paramMyAcSupDebitNoteM.EInvoiceCancelReason
                ' EInvoiceDate and EInvoiceDateTime are assigned without the Nothing check that
                ' the other e-invoice dates get.
                objRowM("EInvoiceDate") = paramMyAcSupDebitNoteM.EInvoiceDate
                ' Visual Basic identifiers ignore case, so the property spelling here does not
                ' have to match the casing of the column name or the declaration.
                objRowM("EInvoiceDateTime") = paramMyAcSupDebitNoteM.EInvoicedatetime
                ' The issuer's digital signature is stored as the model holds it. This method does
                ' not produce or verify it.
                objRowM("EInvoiceIssuerDigitalSignature") = paramMyAcSupDebitNoteM.EInvoiceIssuerDigitalSignature
                ' The e-invoice currency and rate have their own columns, separate from
                ' AcCurrencyID and CurrencyRate on the header. Nothing here keeps the two pairs
                ' equal.
                objRowM("AcEInvoiceCurrencyID") = paramMyAcSupDebitNoteM.AcEInvoiceCurrencyID
                objRowM("EInvoiceCurrencyRate") = paramMyAcSupDebitNoteM.EInvoiceCurrencyRate
                objRowM("AcEInvoiceBillingFrequencyID") = paramMyAcSupDebitNoteM.AcEInvoiceBillingFrequencyID
                ' The billing period start and end are handled like the other optional dates. They
                ' are not checked against each other or against the billing frequency above.
                If (paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing) Then
                    objRowM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    objRowM("EInvoiceBillingPeriodStartDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing) Then
                    objRowM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    objRowM("EInvoiceBillingPeriodEndDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate
                End If
                ' The document-level tax type and the per-tax-type amounts are copied as single
                ' values into the header row. No breakdown by detail line is built here.
                objRowM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                objRowM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                objRowM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                objRowM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                objRowM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals are stored as given. EInvoiceTotalExcludingTax 100 and
                ' EInvoiceTotalTaxAmount 6 do not make this method write 106 into
                ' EInvoiceTotalIncludingTax; that column gets the model's own value.
                objRowM("EInvoiceTotalExcludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalExcludingTax
                objRowM("EInvoiceTotalIncludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalIncludingTax
                objRowM("EInvoiceTotalNetAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalNetAmount
                objRowM("EInvoiceTotalDiscountValue") = paramMyAcSupDebitNoteM.EInvoiceTotalDiscountValue
                objRowM("EInvoiceTotalFeeChargeAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalFeeChargeAmount
                objRowM("EInvoiceTotalTaxAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalTaxAmount
                objRowM("EInvoiceTotalPayableAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalPayableAmount
                objRowM("EInvoiceRoundingAmount") = paramMyAcSupDebitNoteM.EInvoiceRoundingAmount
                ' Payment mode, supplier bank account and payment terms are copied as separate
                ' values. None of them is checked against the header's AcTermID.
                objRowM("AcEInvoicePaymentModeID") = paramMyAcSupDebitNoteM.AcEInvoicePaymentModeID
                objRowM("EInvoiceSupplierBankAccountNumber") = paramMyAcSupDebitNoteM.EInvoiceSupplierBankAccountNumber
                objRowM("EInvoicePaymentTerms") = paramMyAcSupDebitNoteM.EInvoicePaymentTerms
                ' The prepayment amount is written even when its dates are unset. The two date
                ' columns that follow may be NULL while the amount is not.
                objRowM("EInvoicePrePaymentAmount") = paramMyAcSupDebitNoteM.EInvoicePrePaymentAmount
                If (paramMyAcSupDebitNoteM.EInvoicePrePaymentDate Is Nothing) Then
                    objRowM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    objRowM("EInvoicePrePaymentDate") = paramMyAcSupDebitNoteM.EInvoicePrePaymentDate
                End If
                ' The prepayment date and date-time are stored in two columns and checked
                ' separately. Either one can be NULL while the other holds a value.
                If (paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime Is Nothing) Then
                    objRowM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    objRowM("EInvoicePrePaymentDateTime") = paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime
                End If
                ' The prepayment reference and bill reference numbers are copied as text, with no
                ' Nothing check.
                objRowM("EInvoicePrePaymentReferenceNumber") = paramMyAcSupDebitNoteM.EInvoicePrePaymentReferenceNumber
                objRowM("EInvoiceBillReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceBillReferenceNumber
                ' Both shipping flags are stored, but the recipient fields below are copied
                ' whatever the flags say. A model with EInvoiceIsShippingRecipientApplicable off
                ' still has its recipient name and address written.
                objRowM("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupDebitNoteM.EInvoiceIsShippingRecipientApplicable
                objRowM("EInvoiceIsBillingSameAsShipping") = paramMyAcSupDebitNoteM.EInvoiceIsBillingSameAsShipping
                objRowM("EInvoiceShippingRecipientName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientName
                objRowM("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine0
                objRowM("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine1
                objRowM("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine2
                objRowM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                objRowM("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressCityName
                objRowM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                objRowM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                ' The recipient's TIN, registration type and four registration numbers follow the
                ' same rule as the supplier and buyer: all of them are written regardless of the
                ' type.
                objRowM("EInvoiceShippingRecipientTIN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientTIN
                objRowM("EInvoiceShippingRecipientRegNumber") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber
                objRowM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                objRowM("EInvoiceShippingRecipientRegType") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegType
                objRowM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                objRowM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                objRowM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                objRowM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                ' Customs form references, incoterms, free trade agreement and exporter
                ' authorisation number are copied straight across, with no check that they belong
                ' together.
                objRowM("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormReferenceNumber
                objRowM("EInvoiceIncoterms") = paramMyAcSupDebitNoteM.EInvoiceIncoterms
                objRowM("EInvoiceFreeTradeAgreement") = paramMyAcSupDebitNoteM.EInvoiceFreeTradeAgreement
                objRowM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                objRowM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                ' Additional discount, additional fee and other charges are copied as separate
                ' amounts. EInvoiceOtherChargesAmount and its reason are written even when
                ' EInvoiceOtherChargesIsEnabled is off.
                objRowM("EInvoiceAdditionalDiscountAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalDiscountAmount
                objRowM("EInvoiceAdditionalFeeAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalFeeAmount
                objRowM("EInvoiceOtherChargesIsEnabled") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesIsEnabled
                objRowM("EInvoiceOtherChargesAmount") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesAmount
                objRowM("EInvoiceOtherChargesReason") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesReason
                ' Submission and validation identifiers are copied from the model and not left
                ' empty. The new row starts with whatever submission results the model already
                ' holds.
                objRowM("EInvoiceSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionUUID
                objRowM("EInvoiceValidationUUID") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID
                ' Validation date-time and validation date are separate columns, and each becomes
                ' NULL on its own when it is unset.
                If (paramMyAcSupDebitNoteM.EInvoiceValidationdatetime Is Nothing) Then
                    objRowM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    objRowM("EInvoiceValidationDateTime") = paramMyAcSupDebitNoteM.EInvoiceValidationdatetime
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceValidationDate Is Nothing) Then
                    objRowM("EInvoiceValidationDate") = DBNull.Value
                Else
                    objRowM("EInvoiceValidationDate") = paramMyAcSupDebitNoteM.EInvoiceValidationDate
                End If
                ' The validation link and the submission document identifiers are copied as text
                ' without a Nothing check.
                objRowM("EInvoiceValidationLink") = paramMyAcSupDebitNoteM.EInvoiceValidationLink
                objRowM("EInvoiceSubmissionDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentUUID
                objRowM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                ' The rejection flag and its error code, message, target and details are copied as
                ' a group. No error field is cleared when the flag is off.
                objRowM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                objRowM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                objRowM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                objRowM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                objRowM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                ' The submission request date is optional, while the request by and body fields
                ' next to it are written directly.
                If (paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing) Then
                    objRowM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    objRowM("EInvoiceSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate
                End If
                objRowM("EInvoiceSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBy
                objRowM("EInvoiceSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBody
                ' The submission response date follows the same optional-date rule. The response
                ' by and body fields are copied as given.
                If (paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing) Then
                    objRowM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    objRowM("EInvoiceSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate
                End If
                objRowM("EInvoiceSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBy
                objRowM("EInvoiceSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBody
                ' The response error flag, HTTP status code and error fields are copied. The
                ' status code is stored as the model holds it, with no mapping here.
                objRowM("EInvoiceSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseIsError
                objRowM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                objRowM("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorCode
                objRowM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                objRowM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                objRowM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorDetails
                ' The get-submission request and response fields mirror the submission fields
                ' above and are copied under the same rules.
                If (paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing) Then
                    objRowM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    objRowM("EInvoiceGetSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If
                objRowM("EInvoiceGetSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBy
                objRowM("EInvoiceGetSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBody
                If (paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing) Then
                    objRowM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    objRowM("EInvoiceGetSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If
                objRowM("EInvoiceGetSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBy
                objRowM("EInvoiceGetSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBody
                objRowM("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseIsError
                objRowM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                objRowM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                objRowM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                objRowM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                objRowM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                ' The get-submission output fields are stored one to one. The document count is
                ' not checked against the number of detail rows saved below.
                objRowM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                objRowM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount
                ' The received, issued and validated date-times from the get-submission output are
                ' each optional and are written independently of one another.
                If (paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived Is Nothing) Then
                    objRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    objRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived
                End If
                objRowM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                objRowM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                objRowM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                objRowM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                objRowM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                objRowM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                objRowM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                objRowM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                objRowM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                objRowM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                objRowM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If (paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued Is Nothing) Then
                    objRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    objRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived Is Nothing) Then
                    objRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    objRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated Is Nothing) Then
                    objRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    objRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated
                End If
                ' The totals reported by the get-submission output are stored next to the header's
                ' own totals and are not compared with them.
                objRowM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                objRowM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                objRowM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                objRowM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                objRowM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                ' The cancel and reject-request date-times from the output are optional dates that
                ' can each be NULL on their own.
                If (paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime Is Nothing) Then
                    objRowM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    objRowM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime Is Nothing) Then
                    objRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    objRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime
                End If
                objRowM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                objRowM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                ' The cancel request date is optional. The request by and body beside it are
                ' always copied directly.
                If (paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate Is Nothing) Then
                    objRowM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    objRowM("EInvoiceCancelRequestDate") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate
                End If
                objRowM("EInvoiceCancelRequestBy") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBy
                objRowM("EInvoiceCancelRequestBody") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBody
                If (paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate Is Nothing) Then
                    objRowM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    objRowM("EInvoiceCancelResponseDate") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate
                End If
                objRowM("EInvoiceCancelResponseBy") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBy
                objRowM("EInvoiceCancelResponseBody") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBody
                ' The cancel response error flag and its error fields are stored together, as the
                ' submission response errors are.
                objRowM("EInvoiceCancelResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseIsError
                objRowM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                objRowM("EInvoiceCancelResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorCode
                objRowM("EInvoiceCancelResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorMessage
                objRowM("EInvoiceCancelResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorTarget
                objRowM("EInvoiceCancelResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorDetails
                ' Process stamp, name and by are copied as given. This method does not stamp the
                ' process itself.
                objRowM("EInvoiceProcessStamp") = paramMyAcSupDebitNoteM.EInvoiceProcessStamp
                objRowM("EInvoiceProcessName") = paramMyAcSupDebitNoteM.EInvoiceProcessName
                objRowM("EInvoiceProcessBy") = paramMyAcSupDebitNoteM.EInvoiceProcessBy
                ' Process start and end are independent optional dates. A start with no end is
                ' stored with the end as NULL.
                If (paramMyAcSupDebitNoteM.EInvoiceProcessStartDate Is Nothing) Then
                    objRowM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    objRowM("EInvoiceProcessStartDate") = paramMyAcSupDebitNoteM.EInvoiceProcessStartDate
                End If
                If (paramMyAcSupDebitNoteM.EInvoiceProcessEndDate Is Nothing) Then
                    objRowM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    objRowM("EInvoiceProcessEndDate") = paramMyAcSupDebitNoteM.EInvoiceProcessEndDate
                End If
                ' The process log and the self-service URL are copied as text, unchanged.
                objRowM("EInvoiceProcessLog") = paramMyAcSupDebitNoteM.EInvoiceProcessLog
                objRowM("EInvoiceSEPSelfServiceUrl") = paramMyAcSupDebitNoteM.EInvoiceSEPSelfServiceUrl
                ' The header's match type, document number and reference number are copied
                ' separately from each detail row's MatchType and MatchDocumentNo. Nothing here
                ' links the header match to the line matches.
                objRowM("EInvoiceMatchType") = paramMyAcSupDebitNoteM.EInvoiceMatchType
                objRowM("EInvoiceMatchDocumentNo") = paramMyAcSupDebitNoteM.EInvoiceMatchDocumentNo
                objRowM("EInvoiceMatchReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceMatchReferenceNumber
                ' Advance cost amounts and the calculation method are stored as given. The method
                ' value is not applied to any amount here, and each detail row carries its own
                ' advance cost amounts.
                objRowM("DocumentItemAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemAdvanceCostAmount
                objRowM("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalAdvanceCostAmount
                objRowM("AdvanceCostCalculationMethod") = paramMyAcSupDebitNoteM.AdvanceCostCalculationMethod
                ' Adding the row puts it in the Added state, which is what makes Update send it as
                ' an INSERT. A row created with NewRow but never added would not be saved.
                objTableM.Rows.Add(objRowM)

                ' Rows are built in the list's own order. An empty list saves the header alone. A
                ' list that is Nothing throws here, before either Update, so nothing is saved and
                ' the message goes to paramError.
                For Each myAcSupDebitNoteD As ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD In paramMyAcSupDebitNoteD

                    ' NewRow gives a row with the detail table's columns but does not add it to
                    ' the table. If any assignment below throws, the row never joins the table.
                    Dim objRowD As DataRow = objTableD.NewRow()

                    ' The detail key comes from the item and is not generated here. Two items with
                    ' the same AcSupDebitNoteDID in one list would both be sent, and the database
                    ' decides what happens.
                    objRowD("AcSupDebitNoteDID") = myAcSupDebitNoteD.AcSupDebitNoteDID
                    ' The link to the header is read from each detail item, not copied from the
                    ' header object above. The caller must set it to the same value as the
                    ' header's AcSupDebitNoteMID.
                    objRowD("AcSupDebitNoteMID") = myAcSupDebitNoteD.AcSupDebitNoteMID
                    ' ItemNo and ItemDisplaySeq are copied from the item. The loop does not number
                    ' items by their position in the list.
                    objRowD("ItemNo") = myAcSupDebitNoteD.ItemNo
                    objRowD("ItemDisplaySeq") = myAcSupDebitNoteD.ItemDisplaySeq
                    ' Each detail row takes its company from its own item, not from the header row
                    ' built above.
                    objRowD("AcCompanyID") = myAcSupDebitNoteD.AcCompanyID
                    ' The stock and UOM IDs are copied without any lookup, so an unknown stock or
                    ' UOM is not caught in this method.
                    objRowD("AcStockID") = myAcSupDebitNoteD.AcStockID
                    objRowD("AcStockUOMID") = myAcSupDebitNoteD.AcStockUOMID
                    ' Unit price, quantity and gross total are copied as given. With ItemUnitPrice
                    ' 2.50 and ItemQuantity 3, ItemGrossTotal is whatever the item holds, not 7.50
                    ' worked out here.
                    objRowD("ItemUnitPrice") = myAcSupDebitNoteD.ItemUnitPrice
                    objRowD("ItemQuantity") = myAcSupDebitNoteD.ItemQuantity
                    objRowD("ItemGrossTotal") = myAcSupDebitNoteD.ItemGrossTotal
                    ' Missing optional text is stored as SQL NULL, not as an empty string. If
                    ' returns Object here, so the row receives either DBNull.Value or the value
                    ' itself.
                    objRowD("ItemDiscountType") = If(myAcSupDebitNoteD.ItemDiscountType Is Nothing, DBNull.Value, myAcSupDebitNoteD.ItemDiscountType)
                    ' Discount, tax and total price are also taken as given. ItemTotalPrice is not
                    ' recomputed from gross, discount and tax.
                    objRowD("ItemDiscountAmount") = myAcSupDebitNoteD.ItemDiscountAmount
                    objRowD("ItemTaxInput") = myAcSupDebitNoteD.ItemTaxInput
                    objRowD("ItemTaxAmount") = myAcSupDebitNoteD.ItemTaxAmount
                    objRowD("ItemTotalPrice") = myAcSupDebitNoteD.ItemTotalPrice
                    ' Each item carries its own currency rate. The local amounts beside it are
                    ' copied rather than derived from that rate or from the header's CurrencyRate.
                    objRowD("ItemCurrencyRate") = myAcSupDebitNoteD.ItemCurrencyRate
                    objRowD("ItemLocalGrossTotal") = myAcSupDebitNoteD.ItemLocalGrossTotal
                    objRowD("ItemLocalDiscountAmount") = myAcSupDebitNoteD.ItemLocalDiscountAmount
                    objRowD("ItemLocalTaxAmount") = myAcSupDebitNoteD.ItemLocalTaxAmount
                    objRowD("ItemLocalTotalPrice") = myAcSupDebitNoteD.ItemLocalTotalPrice
                    objRowD("ItemRemark1") = If(myAcSupDebitNoteD.ItemRemark1 Is Nothing, DBNull.Value, myAcSupDebitNoteD.ItemRemark1)
                    objRowD("ItemRemark2") = If(myAcSupDebitNoteD.ItemRemark2 Is Nothing, DBNull.Value, myAcSupDebitNoteD.ItemRemark2)
                    ' MatchIsActive and MatchItemNo are copied directly, while MatchType and
                    ' MatchDocumentNo get the Nothing-to-DBNull handling.
                    objRowD("MatchIsActive") = myAcSupDebitNoteD.MatchIsActive
                    objRowD("MatchType") = If(myAcSupDebitNoteD.MatchType Is Nothing, DBNull.Value, myAcSupDebitNoteD.MatchType)
                    objRowD("MatchDocumentNo") = If(myAcSupDebitNoteD.MatchDocumentNo Is Nothing, DBNull.Value, myAcSupDebitNoteD.MatchDocumentNo)
                    objRowD("MatchItemNo") = myAcSupDebitNoteD.MatchItemNo
                    ' SupplierSKU has no Nothing check, unlike the remarks and match text around
                    ' it.
                    objRowD("SupplierSKU") = myAcSupDebitNoteD.SupplierSKU
                    objRowD("CreateBy") = If(myAcSupDebitNoteD.CreateBy Is Nothing, DBNull.Value, myAcSupDebitNoteD.CreateBy)
                    ' A detail item without create or edit details stores NULL in these audit
                    ' columns. Other detail columns are copied as they are.
                    objRowD("CreateDate") = If(myAcSupDebitNoteD.CreateDate Is Nothing, DBNull.Value, myAcSupDebitNoteD.CreateDate)
                    objRowD("EditBy") = If(myAcSupDebitNoteD.EditBy Is Nothing, DBNull.Value, myAcSupDebitNoteD.EditBy)
                    objRowD("EditDate") = If(myAcSupDebitNoteD.EditDate Is Nothing, DBNull.Value, myAcSupDebitNoteD.EditDate)
                    ' Stamp and location come from the item, so a detail row's location can differ
                    ' from the header's AcLocationID.
                    objRowD("Stamp") = myAcSupDebitNoteD.Stamp
                    objRowD("AcLocationID") = myAcSupDebitNoteD.AcLocationID
                    ' A tax ID that is Nothing is stored as NULL. ItemTaxInput and the tax amounts
                    ' above are still written as the item holds them.
                    objRowD("AcTaxID") = If(myAcSupDebitNoteD.AcTaxID Is Nothing, DBNull.Value, myAcSupDebitNoteD.AcTaxID)
                    ' The with-GST and without-GST price and total pairs are copied, not derived.
                    ' ItemIsGSTInclusive and ItemGSTPercent do not change them here.
                    objRowD("ItemIsGSTInclusive") = myAcSupDebitNoteD.ItemIsGSTInclusive
                    objRowD("ItemIsCapitalGoods") = myAcSupDebitNoteD.ItemIsCapitalGoods
                    objRowD("ItemGSTPercent") = myAcSupDebitNoteD.ItemGSTPercent
                    objRowD("ItemUnitPriceInput") = myAcSupDebitNoteD.ItemUnitPriceInput
                    objRowD("ItemUnitPriceWithGST") = myAcSupDebitNoteD.ItemUnitPriceWithGST
                    objRowD("ItemUnitPriceWithoutGST") = myAcSupDebitNoteD.ItemUnitPriceWithoutGST
                    objRowD("ItemGrossTotalWithGST") = myAcSupDebitNoteD.ItemGrossTotalWithGST
                    objRowD("ItemGrossTotalWithoutGST") = myAcSupDebitNoteD.ItemGrossTotalWithoutGST
                    objRowD("ItemDiscountAmountWithGST") = myAcSupDebitNoteD.ItemDiscountAmountWithGST
                    objRowD("ItemDiscountAmountWithoutGST") = myAcSupDebitNoteD.ItemDiscountAmountWithoutGST
                    objRowD("ItemTotalPriceWithGST") = myAcSupDebitNoteD.ItemTotalPriceWithGST
                    objRowD("ItemTotalPriceWithoutGST") = myAcSupDebitNoteD.ItemTotalPriceWithoutGST
                    objRowD("ItemGSTAmount") = myAcSupDebitNoteD.ItemGSTAmount
                    objRowD("ItemLocalGSTAmount") = myAcSupDebitNoteD.ItemLocalGSTAmount
                    objRowD("ItemLocalGrossTotalWithGST") = myAcSupDebitNoteD.ItemLocalGrossTotalWithGST
                    objRowD("ItemLocalGrossTotalWithoutGST") = myAcSupDebitNoteD.ItemLocalGrossTotalWithoutGST
                    objRowD("ItemLocalDiscountAmountWithGST") = myAcSupDebitNoteD.ItemLocalDiscountAmountWithGST
                    objRowD("ItemLocalDiscountAmountWithoutGST") = myAcSupDebitNoteD.ItemLocalDiscountAmountWithoutGST
                    objRowD("ItemLocalTotalPriceWithGST") = myAcSupDebitNoteD.ItemLocalTotalPriceWithGST
                    objRowD("ItemLocalTotalPriceWithoutGST") = myAcSupDebitNoteD.ItemLocalTotalPriceWithoutGST
                    ' Item, GST and deferred GST account numbers, department and job are copied
                    ' per item. None of them is filled in from the header's accounts.
                    objRowD("AccountNoItem") = myAcSupDebitNoteD.AccountNoItem
                    objRowD("AccountNoGST") = myAcSupDebitNoteD.AccountNoGST
                    objRowD("AcAccountDepartmentID") = myAcSupDebitNoteD.AcAccountDepartmentID
                    objRowD("AcAccountJobID") = myAcSupDebitNoteD.AcAccountJobID
                    objRowD("AccountNoDeferredGST") = myAcSupDebitNoteD.AccountNoDeferredGST
                    ' The GST adjustment and system amounts for each line are stored as given,
                    ' with no check against the header's GST adjustment totals.
                    objRowD("ItemGSTAdjustmentAmount") = myAcSupDebitNoteD.ItemGSTAdjustmentAmount
                    objRowD("ItemGSTSystemAmount") = myAcSupDebitNoteD.ItemGSTSystemAmount
                    objRowD("ItemLocalGSTAdjustmentAmount") = myAcSupDebitNoteD.ItemLocalGSTAdjustmentAmount
                    objRowD("ItemLocalGSTSystemAmount") = myAcSupDebitNoteD.ItemLocalGSTSystemAmount
                    ' Tariff, barcode, third remark and classification each become NULL when they
                    ' are Nothing, under the same substitution as the other optional text.
                    objRowD("AcTariffID") = If(myAcSupDebitNoteD.AcTariffID Is Nothing, DBNull.Value, myAcSupDebitNoteD.AcTariffID)
                    objRowD("StockBarcode") = If(myAcSupDebitNoteD.StockBarcode Is Nothing, DBNull.Value, myAcSupDebitNoteD.StockBarcode)
                    objRowD("ItemRemark3") = If(myAcSupDebitNoteD.ItemRemark3 Is Nothing, DBNull.Value, myAcSupDebitNoteD.ItemRemark3)
                    objRowD("AcEInvoiceItemClassificationID") = If(myAcSupDebitNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myAcSupDebitNoteD.AcEInvoiceItemClassificationID)
                    ' The e-invoice item fields are written alongside the item's own price and
                    ' quantity columns. EInvoiceItemQuantity and EInvoiceItemUnitPrice are not
                    ' taken from ItemQuantity and ItemUnitPrice here.
                    objRowD("EInvoiceItemDescription") = myAcSupDebitNoteD.EInvoiceItemDescription
                    objRowD("EInvoiceItemUnitPrice") = myAcSupDebitNoteD.EInvoiceItemUnitPrice
                    objRowD("AcEInvoiceItemTaxTypeID") = myAcSupDebitNoteD.AcEInvoiceItemTaxTypeID
                    ' The e-invoice tax rate and tax amount are copied as a pair. This method does
                    ' not multiply the rate into the amount.
                    objRowD("EInvoiceItemTaxRate") = myAcSupDebitNoteD.EInvoiceItemTaxRate
                    objRowD("EInvoiceItemTaxAmount") = myAcSupDebitNoteD.EInvoiceItemTaxAmount
                    objRowD("EInvoiceItemTaxExemptionDetails") = If(myAcSupDebitNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myAcSupDebitNoteD.EInvoiceItemTaxExemptionDetails)
                    objRowD("EInvoiceItemAmountExemptedFromTax") = myAcSupDebitNoteD.EInvoiceItemAmountExemptedFromTax
                    objRowD("EInvoiceItemSubTotal") = myAcSupDebitNoteD.EInvoiceItemSubTotal
                    objRowD("EInvoiceItemTotalExcludingTax") = myAcSupDebitNoteD.EInvoiceItemTotalExcludingTax
                    objRowD("EInvoiceItemQuantity") = myAcSupDebitNoteD.EInvoiceItemQuantity
                    objRowD("EInvoiceItemMeasurement") = If(myAcSupDebitNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myAcSupDebitNoteD.EInvoiceItemMeasurement)
                    ' The discount and fee-charge rates and amounts are stored as separate values,
                    ' with no calculation between them.
                    objRowD("EInvoiceItemDiscountRate") = myAcSupDebitNoteD.EInvoiceItemDiscountRate
                    objRowD("EInvoiceItemDiscountAmount") = myAcSupDebitNoteD.EInvoiceItemDiscountAmount
                    objRowD("EInvoiceItemFeeChargeRate") = myAcSupDebitNoteD.EInvoiceItemFeeChargeRate
                    objRowD("EInvoiceItemFeeChargeAmount") = myAcSupDebitNoteD.EInvoiceItemFeeChargeAmount
                    ' The product tariff code and origin country become NULL when they are
                    ' Nothing, so a line without them is still saved.
                    objRowD("EInvoiceItemProductTariffCode") = If(myAcSupDebitNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myAcSupDebitNoteD.EInvoiceItemProductTariffCode)
                    objRowD("AcEInvoiceItemOriginCountryID") = If(myAcSupDebitNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myAcSupDebitNoteD.AcEInvoiceItemOriginCountryID)
                    ' Each item's advance cost amounts are copied. Nothing sums them into the
                    ' header's DocumentItemAdvanceCostAmount.
                    objRowD("ItemAdvanceCostAmount") = myAcSupDebitNoteD.ItemAdvanceCostAmount
                    objRowD("ItemLocalAdvanceCostAmount") = myAcSupDebitNoteD.ItemLocalAdvanceCostAmount


                    ' A row is added only after every column is set. If an assignment above
                    ' throws, that item's row is left out and the Catch is reached before any
                    ' Update.
                    objTableD.Rows.Add(objRowD)
                Next

                ' Header rows are sent before detail rows, so any detail row that points to the
                ' header by AcSupDebitNoteMID finds it already in the database. The two calls are
                ' wrapped in one transaction. If the detail insert fails, the header row is rolled
                ' back while the method reports False through mySuccess and paramError.
                connection.Open()
                ' If Commit is not reached, disposing the transaction at the end of this Using
                ' rolls it back. An exception from either Update therefore undoes the header
                ' insert before the Catch runs.
                Using transaction As SqlTransaction = connection.BeginTransaction()
                    ' Commands run on a connection with a pending local transaction must carry
                    ' that transaction, or ADO.NET refuses to execute them. The command builder
                    ' takes the connection and transaction from SelectCommand when it prepares
                    ' each INSERT, so these two lines put both saves inside the transaction.
                    objAdapterM.SelectCommand.Transaction = transaction
                    objAdapterD.SelectCommand.Transaction = transaction
                    ' For the header table this sends one INSERT for the single added row. The
                    ' returned row count is not used.
                    objAdapterM.Update(objTableM)
                    ' Each added detail row is sent as its own INSERT. At the first row that fails,
                    ' the adapter throws: rows before it are rolled back with the header and rows
                    ' after it are not sent. With an empty detail list this call sends nothing and
                    ' returns normally.
                    objAdapterD.Update(objTableD)
                    ' Commit is the last step inside the Try. If it throws, the Catch records the
                    ' message and the method returns False.
                    transaction.Commit()
                End Using

            End Using

            ' This line is reached only when both Update calls have returned without throwing.
            mySuccess = True

        Catch ex As Exception
            ' Only the message is kept; the exception type, stack trace and inner exception are
            ' dropped.
            paramError = ex.Message
            ' Every exception path ends here with False, whether the exception came from building
            ' rows, opening the connection, either insert or the commit.
            mySuccess = False

        End Try
        ' This is the single exit point. mySuccess is True only when the Try block ran to its end.
        Return mySuccess
    End Function

End Class

Imports ValbeRo.EldeNix.DynaMod.Models

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Inserts one credit note as a header row in AcCusCreditNoteM plus one row per entry of
    ''' paramMyAcCusCreditNoteD in AcCusCreditNoteD. It returns True only when both adapter updates
    ''' finish without throwing. On any exception it returns False and puts the message in
    ''' paramError, which is left unchanged on success. The caller must supply an ID for the header
    ''' and for every line; nothing here generates or checks them.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramMyAcCusCreditNoteD As List(Of AcCusCreditNoteD), ByRef paramError As String, ByRef paramAcCusCreditNoteMFromExcel As DataTable) As Boolean

        ' Starts False so that any path that does not reach the end of the Try block reports
        ' failure.
        Dim Success As Boolean = False

        ' Every failure from here to Commit reaches the same Catch: a wrong column name, a value
        ' that will not convert, a lost connection or a database constraint. The caller cannot
        ' tell these apart except by the message text. No exception escapes the method. For
        ' example, if the connection drops during the detail Update, the call returns False with
        ' that message, and no rows remain, because Commit was never reached.
        Try

            ' The condition 1 = 2 matches no rows, so Fill brings back only the column layout of
            ' the table and no data. Both tables start empty, and every row sent later is a new
            ' row built below.
            Dim sQueryM = "SELECT * FROM AcCusCreditNoteM WHERE 1 = 2"
            ' SELECT * gives each DataTable every column its table has when the method runs. The
            ' rows below can therefore be filled by column name without a column list being kept
            ' here. It also means the generated INSERT covers whatever columns the table holds at
            ' that moment.
            Dim sQueryD = "SELECT * FROM AcCusCreditNoteD WHERE 1 = 2"

            ' The connection is closed and disposed when the Using block ends, including when an
            ' exception leaves it early. Fill opens and closes it on its own. It is opened
            ' explicitly only before the Update calls, so that both run in one transaction.
            Using sqlconn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                ' The header and the lines each get their own adapter. An adapter's Update only
                ' writes rows for the single table its own SELECT names, so this split lets the
                ' two tables be written by two Update calls, in the order chosen near the end of
                ' the method.
                Dim sqlAdapterM As New SqlClient.SqlDataAdapter(sQueryM, sqlconn)
                ' The command builder derives the INSERT statement from the adapter's SELECT. It
                ' must stay a plain single-table query, or Update has no insert command to run.
                ' The builder variable only has to exist for that link to hold; it is never read.
                Dim sqlCMDM As New SqlClient.SqlCommandBuilder(sqlAdapterM)

                ' The detail adapter is set up the same way as the header adapter. It has its own
                ' command builder, so its INSERT names only AcCusCreditNoteD's columns and is
                ' built independently of the header's.
                Dim sqlAdapterD As New SqlClient.SqlDataAdapter(sQueryD, sqlconn)
                Dim sqlCMDD As New SqlClient.SqlCommandBuilder(sqlAdapterD)

                ' Fill with default settings adds each column with its name and .NET type. It does
                ' not set MaxLength, and it does not copy the table's NOT NULL rules onto the
                ' columns. An overlong string or a null in a required column is therefore accepted
                ' by the row assignments below. The database rejects it only at Update, inside the
                ' transaction.
                Dim sDataTableM As DataTable = New DataTable("AcCusCreditNoteM")
                ' Filling from the empty query gives the DataTable the table's column names and
                ' types. Every DatRowM("...") name below must match one of those columns, or the
                ' assignment throws and the whole save is reported as failed.
                sqlAdapterM.Fill(sDataTableM)

                Dim sDataTableD As DataTable = New DataTable("AcCusCreditNoteD")
                ' The same holds for the lines. For example, a line whose ItemRemark1 is longer
                ' than the column allows is accepted into sDataTableD. It fails only when
                ' sqlAdapterD.Update sends it, and that failure also rolls back the header insert
                ' already sent.
                sqlAdapterD.Fill(sDataTableD)

                ' NewRow creates a detached row with this table's columns. It is sent to the
                ' database only after Rows.Add marks it as Added.
                Dim DatRowM As DataRow = sDataTableM.NewRow
                ' The header key is copied from the model as given. If AcCusCreditNoteMID is the
                ' table's key and a row with that value already exists, the header insert fails at
                ' Update, and nothing from this call is kept.
                DatRowM("AcCusCreditNoteMID") = paramMyAcCusCreditNoteM.AcCusCreditNoteMID
                ' Customer and location IDs are copied without any lookup. An ID that matches no
                ' customer or location is caught only if the database enforces that link when the
                ' insert runs.
                DatRowM("AcCustomerID") = paramMyAcCusCreditNoteM.AcCustomerID
                DatRowM("AcLocationID") = paramMyAcCusCreditNoteM.AcLocationID
                ' Each assignment converts the value to the column's .NET type as set by Fill. A
                ' value that cannot be converted throws at the assignment, before any SQL is sent,
                ' and the whole save reports False with the conversion message.
                DatRowM("DocumentDate") = paramMyAcCusCreditNoteM.DocumentDate
                ' A term of Nothing or "" is stored as "CASH". A term of " " is not empty, so it
                ' is kept as given.
                DatRowM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcTermID), "CASH", paramMyAcCusCreditNoteM.AcTermID)
                ' A salesman of Nothing or "" is stored as "NA". As with the term, a
                ' whitespace-only value is kept as given.
                DatRowM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcSalesmanID), "NA", paramMyAcCusCreditNoteM.AcSalesmanID)
                ' The header totals are stored as supplied. Nothing here adds up the lines or
                ' compares them with the header. For example, three lines of 10.00 each with a
                ' DocumentItemTotalPrice of 25.00 would be saved exactly like that.
                DatRowM("DocumentItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentItemGrossTotal
                DatRowM("DocumentItemDiscountTotal") = paramMyAcCusCreditNoteM.DocumentItemDiscountTotal
                DatRowM("DocumentItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentItemTotalPrice
                ' The discount type and amount are copied as a pair, and the amount is not worked
                ' out from the type. DocumentNetAmount is also taken as supplied: with an amount
                ' of 5.00, the net amount is not reduced by 5.00 here.
                DatRowM("DocumentDiscountType") = paramMyAcCusCreditNoteM.DocumentDiscountType
                DatRowM("DocumentDiscountAmount") = paramMyAcCusCreditNoteM.DocumentDiscountAmount
                DatRowM("DocumentNetAmount") = paramMyAcCusCreditNoteM.DocumentNetAmount
                ' Cent rounding is not applied here. The cent balance and final amount are stored
                ' as the model holds them, for example a final amount of 10.03 with a cent balance
                ' of -0.03. The IsRoundCent flag further down is copied in the same way and
                ' changes no amount in this method.
                DatRowM("DocumentCentBalance") = paramMyAcCusCreditNoteM.DocumentCentBalance
                DatRowM("DocumentFinalAmount") = paramMyAcCusCreditNoteM.DocumentFinalAmount
                ' Foreign and local amounts are copied separately, and the rate is never applied.
                ' With a CurrencyRate of 4.5 and a DocumentNetAmount of 100,
                ' DocumentLocalNetAmount is whatever the model holds, not 450 worked out here.
                DatRowM("AcCurrencyID") = paramMyAcCusCreditNoteM.AcCurrencyID
                DatRowM("CurrencyRate") = paramMyAcCusCreditNoteM.CurrencyRate
                DatRowM("DocumentLocalItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentLocalItemTotalPrice
                DatRowM("DocumentLocalDiscountAmount") = paramMyAcCusCreditNoteM.DocumentLocalDiscountAmount
                DatRowM("DocumentLocalNetAmount") = paramMyAcCusCreditNoteM.DocumentLocalNetAmount
                DatRowM("DocumentLocalCentBalance") = paramMyAcCusCreditNoteM.DocumentLocalCentBalance
                DatRowM("DocumentLocalFinalAmount") = paramMyAcCusCreditNoteM.DocumentLocalFinalAmount
                ' The reference, remark and note texts have no Nothing test, unlike the optional
                ' dates further down. Each is assigned exactly as the model holds it.
                DatRowM("RefDocumentNo") = paramMyAcCusCreditNoteM.RefDocumentNo
                DatRowM("DocumentRemark") = paramMyAcCusCreditNoteM.DocumentRemark
                DatRowM("ExtraRemark1") = paramMyAcCusCreditNoteM.ExtraRemark1
                DatRowM("ExtraRemark2") = paramMyAcCusCreditNoteM.ExtraRemark2
                DatRowM("ExtraRemark3") = paramMyAcCusCreditNoteM.ExtraRemark3
                DatRowM("ExtraRemark4") = paramMyAcCusCreditNoteM.ExtraRemark4
                DatRowM("DocumentNote") = paramMyAcCusCreditNoteM.DocumentNote
                ' IsCancel is copied like any other field. A note with this flag set still goes
                ' through the same insert and the same commit as any other.
                DatRowM("IsCancel") = paramMyAcCusCreditNoteM.IsCancel
                DatRowM("DocumentYourReference") = paramMyAcCusCreditNoteM.DocumentYourReference
                DatRowM("ShipToRemark") = paramMyAcCusCreditNoteM.ShipToRemark
                DatRowM("ShipToShipVia") = paramMyAcCusCreditNoteM.ShipToShipVia
                DatRowM("ShipToAddress1") = paramMyAcCusCreditNoteM.ShipToAddress1
                DatRowM("ShipToAddress2") = paramMyAcCusCreditNoteM.ShipToAddress2
                DatRowM("ShipToAddress3") = paramMyAcCusCreditNoteM.ShipToAddress3
                DatRowM("ShipToAddress4") = paramMyAcCusCreditNoteM.ShipToAddress4
                DatRowM("ShipToPhone1") = paramMyAcCusCreditNoteM.ShipToPhone1
                DatRowM("ShipToPhone2") = paramMyAcCusCreditNoteM.ShipToPhone2
                DatRowM("ShipToFax") = paramMyAcCusCreditNoteM.ShipToFax
                DatRowM("ShipToContact1") = paramMyAcCusCreditNoteM.ShipToContact1
                DatRowM("ShipToContact2") = paramMyAcCusCreditNoteM.ShipToContact2
                DatRowM("ShipToAttention") = paramMyAcCusCreditNoteM.ShipToAttention
                ' The audit fields come from the model. This method reads neither the clock nor
                ' the current user, so CreateDate and EditDate hold whatever the caller set, even
                ' if those values lie far from the time of the save.
                DatRowM("CreateBy") = paramMyAcCusCreditNoteM.CreateBy
                DatRowM("CreateDate") = paramMyAcCusCreditNoteM.CreateDate
                DatRowM("EditBy") = paramMyAcCusCreditNoteM.EditBy
                DatRowM("EditDate") = paramMyAcCusCreditNoteM.EditDate
                ' Stamp is copied from the model as it stands. Nothing here increments, generates
                ' or checks it.
                DatRowM("Stamp") = paramMyAcCusCreditNoteM.Stamp
                DatRowM("AcCountryID") = paramMyAcCusCreditNoteM.AcCountryID
                ' The header's AcCompanyID is set here, and each line's AcCompanyID is set on its
                ' own from the line object. Nothing in this method makes the two agree.
                DatRowM("AcCompanyID") = paramMyAcCusCreditNoteM.AcCompanyID
                ' The GST totals with and without GST are copied separately and not derived from
                ' each other. For example, 106 with GST, 100 without and a GST amount of 6 are
                ' stored as given. Values that did not match in this way would be stored unchanged
                ' too.
                DatRowM("IsEnableGST") = paramMyAcCusCreditNoteM.IsEnableGST
                DatRowM("DocumentItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST
                DatRowM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST
                DatRowM("DocumentItemDiscountAmountWithGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST
                DatRowM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
                DatRowM("DocumentItemTotalPriceWithGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST
                DatRowM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                DatRowM("DocumentItemGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemGSTAmount
                DatRowM("DocumentItemLocalGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemLocalGSTAmount
                DatRowM("DocumentLocalItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotal
                DatRowM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST
                DatRowM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                DatRowM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                DatRowM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                ' The account, department and job IDs on the header are copied without a lookup.
                ' The lines carry their own department and job IDs, set independently further
                ' down.
                DatRowM("AccountNoTrade") = paramMyAcCusCreditNoteM.AccountNoTrade
                DatRowM("AcAccountDepartmentID") = paramMyAcCusCreditNoteM.AcAccountDepartmentID
                DatRowM("AcAccountJobID") = paramMyAcCusCreditNoteM.AcAccountJobID
                DatRowM("AccountNoDiscount") = paramMyAcCusCreditNoteM.AccountNoDiscount
                DatRowM("AccountNoTax") = paramMyAcCusCreditNoteM.AccountNoTax
                DatRowM("IsRoundCent") = paramMyAcCusCreditNoteM.IsRoundCent
                DatRowM("ExportDeclarationNumber") = paramMyAcCusCreditNoteM.ExportDeclarationNumber
                DatRowM("IsEnableSVT") = paramMyAcCusCreditNoteM.IsEnableSVT
                DatRowM("IsEnableSLT") = paramMyAcCusCreditNoteM.IsEnableSLT
                DatRowM("SSTExemptionCertNumber") = paramMyAcCusCreditNoteM.SSTExemptionCertNumber
                DatRowM("AcShippingMethodID") = paramMyAcCusCreditNoteM.AcShippingMethodID
                ' The e-invoice flag does not decide which e-invoice columns are filled. Every
                ' e-invoice column below is assigned whether this flag is set or not.
                DatRowM("IsEnableEInvoiceMYS") = paramMyAcCusCreditNoteM.IsEnableEInvoiceMYS
                DatRowM("AcEInvoiceDocumentFlowID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentFlowID
                DatRowM("AcEInvoiceDocumentStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentStatusID
                DatRowM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID
                ' The optional date fields from here on are tested for Nothing, and DBNull.Value
                ' is written explicitly so the column is stored as a database null. Any other
                ' value is copied as is.
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    DatRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    ' When a date is present it is assigned with no range check. For example, a
                    ' From date later than its matching To date is stored as given.
                    DatRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    DatRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    DatRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    DatRowM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    DatRowM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    DatRowM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    DatRowM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    DatRowM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    DatRowM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    DatRowM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    DatRowM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    DatRowM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    DatRowM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    DatRowM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    DatRowM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    DatRowM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    DatRowM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    DatRowM("EInvoiceEligibleCancelDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo
                End If
                ' The consolidated flag and the consolidated document number are copied
                ' separately. A number can be stored with the flag off, and the flag can be stored
                ' with no number.
                DatRowM("IsConsolidatedEInvoice") = paramMyAcCusCreditNoteM.IsConsolidatedEInvoice
                DatRowM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated
                ' Names, registration numbers and e-mail addresses for the supplier and buyer are
                ' stored without trimming or format checks. A value with trailing spaces is saved
                ' with those spaces.
                DatRowM("EInvoiceRegName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegName_Supplier
                DatRowM("EInvoiceRegName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegName_Buyer
                DatRowM("EInvoiceRegTIN_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Supplier
                DatRowM("EInvoiceRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Supplier
                DatRowM("EInvoiceSupplierIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceSupplierIsMalaysian
                ' The supplier's RegType and all four RegNumber_ columns are copied together.
                ' Numbers that belong to a different type than the one chosen are not cleared
                ' here.
                DatRowM("EInvoiceSupplierRegType") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegType
                DatRowM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                DatRowM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                DatRowM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN
                DatRowM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                DatRowM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier
                DatRowM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                DatRowM("EInvoiceRegEmail_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Supplier
                DatRowM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                DatRowM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                DatRowM("EInvoiceRegTIN_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Buyer
                DatRowM("EInvoiceRegNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Buyer
                DatRowM("EInvoiceBuyerIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceBuyerIsMalaysian
                DatRowM("EInvoiceBuyerRegType") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegType
                DatRowM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                DatRowM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                DatRowM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN
                DatRowM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                DatRowM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer
                DatRowM("EInvoiceRegEmail_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Buyer
                ' Supplier and buyer address lines, postal zones, cities, and state and country
                ' IDs are copied without any lookup.
                DatRowM("EInvoiceAddressLine0_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Supplier
                DatRowM("EInvoiceAddressLine1_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Supplier
                DatRowM("EInvoiceAddressLine2_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Supplier
                DatRowM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier
                DatRowM("EInvoiceAddressCityName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Supplier
                DatRowM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier
                DatRowM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                DatRowM("EInvoiceAddressLine0_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Buyer
                DatRowM("EInvoiceAddressLine1_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Buyer
                DatRowM("EInvoiceAddressLine2_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Buyer
                DatRowM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer
                DatRowM("EInvoiceAddressCityName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Buyer
                DatRowM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer
                DatRowM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer
                DatRowM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier
                DatRowM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer
                ' The e-invoice version, document type and document numbers are copied as given.
                ' Nothing here generates or checks any of them.
                DatRowM("EInvoiceVersion") = paramMyAcCusCreditNoteM.EInvoiceVersion
                DatRowM("AcEInvoiceDocumentTypeID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentTypeID
                DatRowM("EInvoiceDocumentNumber") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber
                DatRowM("EInvoiceValidationUUID_Original") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID_Original
                DatRowM("EInvoiceCancelReason") = paramMyAcCusCreditNoteM.EInvoiceCancelReason
                ' EInvoiceDate and EInvoiceDateTime are assigned directly, without the Nothing
                ' test used for the other optional dates. They are stored as the model holds them.
                DatRowM("EInvoiceDate") = paramMyAcCusCreditNoteM.EInvoiceDate
                DatRowM("EInvoiceDateTime") = paramMyAcCusCreditNoteM.EInvoiceDateTime
                DatRowM("EInvoiceIssuerDigitalSignature") = paramMyAcCusCreditNoteM.EInvoiceIssuerDigitalSignature
                DatRowM("AcEInvoiceCurrencyID") = paramMyAcCusCreditNoteM.AcEInvoiceCurrencyID
                ' EInvoiceCurrencyRate is a separate column from CurrencyRate above. Both are
                ' copied and never compared, so they can differ in the stored row.
                DatRowM("EInvoiceCurrencyRate") = paramMyAcCusCreditNoteM.EInvoiceCurrencyRate
                DatRowM("AcEInvoiceBillingFrequencyID") = paramMyAcCusCreditNoteM.AcEInvoiceBillingFrequencyID
                ' The billing period start and end dates are null-checked independently, so either
                ' one can be stored without the other.
                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    DatRowM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceBillingPeriodStartDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    DatRowM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceBillingPeriodEndDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate
                End If
                DatRowM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                ' The e-invoice tax totals are copied, not computed. For example, a total
                ' excluding tax of 100 and a tax amount of 6 do not make EInvoiceTotalIncludingTax
                ' 106 here; it keeps the model's value.
                DatRowM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                DatRowM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                DatRowM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                DatRowM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                DatRowM("EInvoiceTotalExcludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalExcludingTax
                DatRowM("EInvoiceTotalIncludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalIncludingTax
                DatRowM("EInvoiceTotalNetAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalNetAmount
                DatRowM("EInvoiceTotalDiscountValue") = paramMyAcCusCreditNoteM.EInvoiceTotalDiscountValue
                DatRowM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount
                DatRowM("EInvoiceTotalTaxAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalTaxAmount
                DatRowM("EInvoiceTotalPayableAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalPayableAmount
                DatRowM("EInvoiceRoundingAmount") = paramMyAcCusCreditNoteM.EInvoiceRoundingAmount
                ' The payment mode, bank account, terms and prepayment amount are stored without
                ' any lookup or check.
                DatRowM("AcEInvoicePaymentModeID") = paramMyAcCusCreditNoteM.AcEInvoicePaymentModeID
                DatRowM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber
                DatRowM("EInvoicePaymentTerms") = paramMyAcCusCreditNoteM.EInvoicePaymentTerms
                DatRowM("EInvoicePrePaymentAmount") = paramMyAcCusCreditNoteM.EInvoicePrePaymentAmount
                ' The prepayment date and the prepayment date-time are separate columns, and each
                ' is nulled independently.
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDate Is Nothing Then
                    DatRowM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    DatRowM("EInvoicePrePaymentDate") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    DatRowM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    DatRowM("EInvoicePrePaymentDateTime") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime
                End If
                ' The prepayment and bill reference numbers are copied as given. Nothing here
                ' checks them against other documents.
                DatRowM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber
                DatRowM("EInvoiceBillReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceBillReferenceNumber
                ' The shipping-recipient fields below are copied whether
                ' EInvoiceIsShippingRecipientApplicable or EInvoiceIsBillingSameAsShipping is set
                ' or not. Neither flag clears or copies any address here.
                DatRowM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable
                DatRowM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping
                DatRowM("EInvoiceShippingRecipientName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientName
                DatRowM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0
                DatRowM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1
                DatRowM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2
                DatRowM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                DatRowM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName
                DatRowM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                DatRowM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                DatRowM("EInvoiceShippingRecipientTIN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientTIN
                DatRowM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber
                DatRowM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                DatRowM("EInvoiceShippingRecipientRegType") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegType
                DatRowM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                DatRowM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                DatRowM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                DatRowM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                ' The customs and trade reference fields are stored as given, with no check of any
                ' kind.
                DatRowM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber
                DatRowM("EInvoiceIncoterms") = paramMyAcCusCreditNoteM.EInvoiceIncoterms
                DatRowM("EInvoiceFreeTradeAgreement") = paramMyAcCusCreditNoteM.EInvoiceFreeTradeAgreement
                DatRowM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                DatRowM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                DatRowM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount
                DatRowM("EInvoiceAdditionalFeeAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalFeeAmount
                ' EInvoiceOtherChargesAmount and EInvoiceOtherChargesReason are copied even when
                ' EInvoiceOtherChargesIsEnabled is off. Nothing sets the amount to zero in that
                ' case.
                DatRowM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled
                DatRowM("EInvoiceOtherChargesAmount") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesAmount
                DatRowM("EInvoiceOtherChargesReason") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesReason
                ' The submission and validation UUIDs are copied from the model. This method never
                ' generates one.
                DatRowM("EInvoiceSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionUUID
                DatRowM("EInvoiceValidationUUID") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID
                ' The validation date-time and the validation date are separate columns, and each
                ' gets its own null check.
                If paramMyAcCusCreditNoteM.EInvoiceValidationDateTime Is Nothing Then
                    DatRowM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    DatRowM("EInvoiceValidationDateTime") = paramMyAcCusCreditNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusCreditNoteM.EInvoiceValidationDate Is Nothing Then
                    DatRowM("EInvoiceValidationDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceValidationDate") = paramMyAcCusCreditNoteM.EInvoiceValidationDate
                End If
                ' The validation link and submission document fields are copied as text, with no
                ' Nothing test.
                DatRowM("EInvoiceValidationLink") = paramMyAcCusCreditNoteM.EInvoiceValidationLink
                DatRowM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID
                DatRowM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                ' The rejection flag and its error fields are stored separately. Error text can be
                ' saved while the flag is off.
                DatRowM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                DatRowM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                DatRowM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                DatRowM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                DatRowM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                ' Request and response dates for each e-invoice call are nullable. The matching
                ' By, Body and error fields next to them are copied without a check.
                If paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    DatRowM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate
                End If
                ' Only the request and response dates in each e-invoice call group get the Nothing
                ' test. The By and Body values next to them are assigned directly.
                DatRowM("EInvoiceSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBy
                DatRowM("EInvoiceSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    DatRowM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate
                End If
                DatRowM("EInvoiceSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBy
                DatRowM("EInvoiceSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBody
                ' The IsError flag, HTTP status code and error fields of a response are copied
                ' independently. No field is derived from another.
                DatRowM("EInvoiceSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseIsError
                DatRowM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                DatRowM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode
                DatRowM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                DatRowM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                DatRowM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    DatRowM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate
                End If
                DatRowM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy
                DatRowM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    DatRowM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate
                End If
                DatRowM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy
                DatRowM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody
                DatRowM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError
                DatRowM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                DatRowM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                DatRowM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                DatRowM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                DatRowM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                ' The submission lookup outputs are stored as the model holds them, including the
                ' document count.
                DatRowM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                DatRowM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                ' Dates returned from the submission lookup follow the same rule: Nothing becomes
                ' a database null.
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    DatRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    DatRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                DatRowM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                DatRowM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                DatRowM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                DatRowM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                DatRowM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                DatRowM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                DatRowM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                DatRowM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                DatRowM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                DatRowM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                DatRowM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    DatRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    DatRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    DatRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    DatRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    DatRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    DatRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                ' The output totals are copied and not compared with the document's own totals
                ' above. The two sets of amounts can differ in the stored row.
                DatRowM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                DatRowM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                DatRowM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                DatRowM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                DatRowM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    DatRowM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    DatRowM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    DatRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    DatRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                DatRowM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                DatRowM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                ' The cancel request and cancel response dates are null-checked. The other cancel
                ' fields are copied as they come.
                If paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    DatRowM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceCancelRequestDate") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate
                End If
                ' The cancel request fields follow the same pattern as the submission fields: the
                ' dates are null-checked, and the other fields are copied directly.
                DatRowM("EInvoiceCancelRequestBy") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBy
                DatRowM("EInvoiceCancelRequestBody") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    DatRowM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceCancelResponseDate") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate
                End If
                DatRowM("EInvoiceCancelResponseBy") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBy
                DatRowM("EInvoiceCancelResponseBody") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBody
                DatRowM("EInvoiceCancelResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseIsError
                DatRowM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                DatRowM("EInvoiceCancelResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorCode
                DatRowM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage
                DatRowM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget
                DatRowM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails
                ' The process stamp, name and user are copied as given. This method does not set
                ' any of them.
                DatRowM("EInvoiceProcessStamp") = paramMyAcCusCreditNoteM.EInvoiceProcessStamp
                DatRowM("EInvoiceProcessName") = paramMyAcCusCreditNoteM.EInvoiceProcessName
                DatRowM("EInvoiceProcessBy") = paramMyAcCusCreditNoteM.EInvoiceProcessBy
                ' The process start and end dates are nullable independently, so a started process
                ' can be stored with no end date.
                If paramMyAcCusCreditNoteM.EInvoiceProcessStartDate Is Nothing Then
                    DatRowM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceProcessStartDate") = paramMyAcCusCreditNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceProcessEndDate Is Nothing Then
                    DatRowM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    DatRowM("EInvoiceProcessEndDate") = paramMyAcCusCreditNoteM.EInvoiceProcessEndDate
                End If
                ' The process log and self-service URL are stored as the model's text, without any
                ' change.
                DatRowM("EInvoiceProcessLog") = paramMyAcCusCreditNoteM.EInvoiceProcessLog
                DatRowM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl
                ' The header's match fields are independent of each line's MatchType and
                ' MatchDocumentNo set below. Nothing here makes them agree.
                DatRowM("EInvoiceMatchType") = paramMyAcCusCreditNoteM.EInvoiceMatchType
                DatRowM("EInvoiceMatchDocumentNo") = paramMyAcCusCreditNoteM.EInvoiceMatchDocumentNo
                DatRowM("EInvoiceMatchReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceMatchReferenceNumber


                ' The header is added to its table before any line is built. Its insert is sent
                ' first at Update time.
                sDataTableM.Rows.Add(DatRowM)

                'Line
                For Each item As AcCusCreditNoteD In paramMyAcCusCreditNoteD
                    ' Each line gets its own new row. When the list is empty the loop adds
                    ' nothing: the header is still saved, and the detail Update has no rows to
                    ' send.
                    Dim DatRowD As DataRow = sDataTableD.NewRow
                    ' Line IDs are copied, and duplicates within the list are not detected here.
                    ' If AcCusCreditNoteDID is the table's key, two lines with the same ID fail at
                    ' the detail Update, and the whole note is rolled back.
                    DatRowD("AcCusCreditNoteDID") = item.AcCusCreditNoteDID
                    ' The link to the header comes from each line's own AcCusCreditNoteMID, not
                    ' from the header object. The caller must set it to the header's
                    ' AcCusCreditNoteMID for the lines to belong to this note.
                    DatRowD("AcCusCreditNoteMID") = item.AcCusCreditNoteMID
                    ' ItemNo and ItemDisplaySeq are not renumbered. For example, lines given
                    ' ItemNo 1, 1 and 2 are sent exactly like that.
                    DatRowD("ItemNo") = item.ItemNo
                    DatRowD("ItemDisplaySeq") = item.ItemDisplaySeq
                    DatRowD("AcCompanyID") = item.AcCompanyID
                    ' The stock and UOM IDs are stored without any lookup. A wrong ID is caught
                    ' only if the database enforces it.
                    DatRowD("AcStockID") = item.AcStockID
                    DatRowD("AcStockUOMID") = item.AcStockUOMID
                    ' Unit price, quantity and gross total are copied separately. A price of 2.50
                    ' with a quantity of 4 does not make ItemGrossTotal 10.00 here; the model's
                    ' value is stored.
                    DatRowD("ItemUnitPrice") = item.ItemUnitPrice
                    DatRowD("ItemQuantity") = item.ItemQuantity
                    DatRowD("ItemGrossTotal") = item.ItemGrossTotal
                    ' On the line rows, optional text and reference fields are mapped from Nothing
                    ' to DBNull.Value one by one. Fields assigned without this check are passed
                    ' through unchanged.
                    DatRowD("ItemDiscountType") = If(item.ItemDiscountType Is Nothing, DBNull.Value, item.ItemDiscountType)
                    ' ItemDiscountAmount has no Nothing test, unlike ItemDiscountType just above.
                    ' A line can therefore be stored with a null discount type and a non-zero
                    ' discount amount.
                    DatRowD("ItemDiscountAmount") = item.ItemDiscountAmount
                    DatRowD("ItemTotalPrice") = item.ItemTotalPrice
                    ' Each line takes ItemCurrencyRate from its own object, not from the header's
                    ' CurrencyRate. The local amounts are stored as supplied, not worked out from
                    ' that rate.
                    DatRowD("ItemCurrencyRate") = item.ItemCurrencyRate
                    DatRowD("ItemLocalGrossTotal") = item.ItemLocalGrossTotal
                    DatRowD("ItemLocalDiscountAmount") = item.ItemLocalDiscountAmount
                    DatRowD("ItemLocalTotalPrice") = item.ItemLocalTotalPrice
                    ' The Nothing test only catches Nothing. An empty string is kept, so a remark
                    ' of "" is stored as empty text and not as a database null.
                    DatRowD("ItemRemark1") = If(item.ItemRemark1 Is Nothing, DBNull.Value, item.ItemRemark1)
                    DatRowD("ItemRemark2") = If(item.ItemRemark2 Is Nothing, DBNull.Value, item.ItemRemark2)
                    DatRowD("MatchIsActive") = item.MatchIsActive
                    DatRowD("MatchType") = If(item.MatchType Is Nothing, DBNull.Value, item.MatchType)
                    DatRowD("MatchDocumentNo") = If(item.MatchDocumentNo Is Nothing, DBNull.Value, item.MatchDocumentNo)
                    ' MatchItemNo is assigned directly, while MatchType and MatchDocumentNo get
                    ' the Nothing test. MatchIsActive does not decide whether any of them are
                    ' filled.
                    DatRowD("MatchItemNo") = item.MatchItemNo
                    DatRowD("CreateBy") = If(item.CreateBy Is Nothing, DBNull.Value, item.CreateBy)
                    ' CreateDate and EditDate on a line are stored as null when Nothing, in the
                    ' same way as the header's optional dates.
                    DatRowD("CreateDate") = If(item.CreateDate Is Nothing, DBNull.Value, item.CreateDate)
                    ' EditBy and EditDate on a line become nulls when Nothing. A line that has
                    ' never been edited can therefore be saved with both empty.
                    DatRowD("EditBy") = If(item.EditBy Is Nothing, DBNull.Value, item.EditBy)
                    DatRowD("EditDate") = If(item.EditDate Is Nothing, DBNull.Value, item.EditDate)
                    ' A line's Stamp is copied from the line object. Nothing here takes it from
                    ' the header's Stamp.
                    DatRowD("Stamp") = item.Stamp
                    ' A null AcTaxID still goes with whatever GST flags and percent the line
                    ' holds. Nothing here checks one against the other.
                    DatRowD("AcTaxID") = If(item.AcTaxID Is Nothing, DBNull.Value, item.AcTaxID)
                    DatRowD("ItemIsGSTInclusive") = item.ItemIsGSTInclusive
                    DatRowD("ItemIsCapitalGoods") = item.ItemIsCapitalGoods
                    ' The line's GST figures are copied, not computed. For example, at 6 percent,
                    ' a price without GST of 100 does not make ItemUnitPriceWithGST 106 here; the
                    ' model's value is stored.
                    DatRowD("ItemGSTPercent") = item.ItemGSTPercent
                    DatRowD("ItemUnitPriceInput") = item.ItemUnitPriceInput
                    DatRowD("ItemUnitPriceWithGST") = item.ItemUnitPriceWithGST
                    DatRowD("ItemUnitPriceWithoutGST") = item.ItemUnitPriceWithoutGST
                    DatRowD("ItemGrossTotalWithGST") = item.ItemGrossTotalWithGST
                    DatRowD("ItemGrossTotalWithoutGST") = item.ItemGrossTotalWithoutGST
                    DatRowD("ItemDiscountAmountWithGST") = item.ItemDiscountAmountWithGST
                    DatRowD("ItemDiscountAmountWithoutGST") = item.ItemDiscountAmountWithoutGST
                    DatRowD("ItemTotalPriceWithGST") = item.ItemTotalPriceWithGST
                    DatRowD("ItemTotalPriceWithoutGST") = item.ItemTotalPriceWithoutGST
                    DatRowD("ItemGSTAmount") = item.ItemGSTAmount
                    DatRowD("ItemLocalGSTAmount") = item.ItemLocalGSTAmount
                    DatRowD("ItemLocalGrossTotalWithGST") = item.ItemLocalGrossTotalWithGST
                    DatRowD("ItemLocalGrossTotalWithoutGST") = item.ItemLocalGrossTotalWithoutGST
                    DatRowD("ItemLocalDiscountAmountWithGST") = item.ItemLocalDiscountAmountWithGST
                    DatRowD("ItemLocalDiscountAmountWithoutGST") = item.ItemLocalDiscountAmountWithoutGST
                    DatRowD("ItemLocalTotalPriceWithGST") = item.ItemLocalTotalPriceWithGST
                    DatRowD("ItemLocalTotalPriceWithoutGST") = item.ItemLocalTotalPriceWithoutGST
                    ' The line's item and GST account numbers, department and job IDs are copied
                    ' without any lookup.
                    DatRowD("AccountNoItem") = item.AccountNoItem
                    DatRowD("AccountNoGST") = item.AccountNoGST
                    DatRowD("AcAccountDepartmentID") = item.AcAccountDepartmentID
                    DatRowD("AcAccountJobID") = item.AcAccountJobID
                    ' The tariff, barcode and third remark follow the same Nothing-to-null rule.
                    ' As before, an empty string is stored as empty text.
                    DatRowD("AcTariffID") = If(item.AcTariffID Is Nothing, DBNull.Value, item.AcTariffID)
                    DatRowD("StockBarcode") = If(item.StockBarcode Is Nothing, DBNull.Value, item.StockBarcode)
                    DatRowD("ItemRemark3") = If(item.ItemRemark3 Is Nothing, DBNull.Value, item.ItemRemark3)
                    DatRowD("AcEInvoiceItemClassificationID") = If(item.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, item.AcEInvoiceItemClassificationID)
                    ' EInvoiceItemDescription has no Nothing test, unlike the classification ID
                    ' just above. It is assigned as the model holds it.
                    DatRowD("EInvoiceItemDescription") = item.EInvoiceItemDescription
                    DatRowD("EInvoiceItemUnitPrice") = item.EInvoiceItemUnitPrice
                    DatRowD("AcEInvoiceItemTaxTypeID") = item.AcEInvoiceItemTaxTypeID
                    ' The tax rate and tax amount are both taken from the line object. A rate of 6
                    ' on a subtotal of 50 does not make the tax amount 3 here; the model's value
                    ' is stored.
                    DatRowD("EInvoiceItemTaxRate") = item.EInvoiceItemTaxRate
                    DatRowD("EInvoiceItemTaxAmount") = item.EInvoiceItemTaxAmount
                    DatRowD("EInvoiceItemTaxExemptionDetails") = If(item.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, item.EInvoiceItemTaxExemptionDetails)
                    DatRowD("EInvoiceItemAmountExemptedFromTax") = item.EInvoiceItemAmountExemptedFromTax
                    DatRowD("EInvoiceItemSubTotal") = item.EInvoiceItemSubTotal
                    DatRowD("EInvoiceItemTotalExcludingTax") = item.EInvoiceItemTotalExcludingTax
                    ' EInvoiceItemQuantity is a separate column from ItemQuantity. Both are copied
                    ' and never compared.
                    DatRowD("EInvoiceItemQuantity") = item.EInvoiceItemQuantity
                    DatRowD("EInvoiceItemMeasurement") = If(item.EInvoiceItemMeasurement Is Nothing, DBNull.Value, item.EInvoiceItemMeasurement)
                    ' The discount and fee-charge rates and amounts are copied in pairs. No amount
                    ' is worked out from its rate.
                    DatRowD("EInvoiceItemDiscountRate") = item.EInvoiceItemDiscountRate
                    DatRowD("EInvoiceItemDiscountAmount") = item.EInvoiceItemDiscountAmount
                    DatRowD("EInvoiceItemFeeChargeRate") = item.EInvoiceItemFeeChargeRate
                    DatRowD("EInvoiceItemFeeChargeAmount") = item.EInvoiceItemFeeChargeAmount
                    ' The product tariff code and the origin country ID become database nulls only
                    ' when they are Nothing.
                    DatRowD("EInvoiceItemProductTariffCode") = If(item.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, item.EInvoiceItemProductTariffCode)
                    DatRowD("AcEInvoiceItemOriginCountryID") = If(item.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, item.AcEInvoiceItemOriginCountryID)
                    ' Rows.Add marks the row as Added, so Update turns it into an INSERT.
                    sDataTableD.Rows.Add(DatRowD)
                Next
                'Line

                sqlconn.Open()
                ' The header and line inserts share one transaction. If any insert throws, the
                ' transaction is disposed without Commit and everything is rolled back.
                Using sqlTran As SqlClient.SqlTransaction = sqlconn.BeginTransaction()
                    ' The command builder runs its generated INSERT on the SelectCommand's
                    ' connection and takes that command's transaction. SqlClient rejects a command
                    ' run on a connection with an open local transaction unless the command
                    ' carries that transaction. So both assignments must come after
                    ' BeginTransaction and before Update, or the inserts throw.
                    sqlAdapterM.SelectCommand.Transaction = sqlTran
                    sqlAdapterD.SelectCommand.Transaction = sqlTran
                    ' Update sends one INSERT for each row marked Added. The header table holds
                    ' exactly one, so this sends exactly one statement. The returned row count is
                    ' not used.
                    sqlAdapterM.Update(sDataTableM)
                    ' The detail rows are sent after the header rows, so each line is inserted after
                    ' the header it points to. If AcCusCreditNoteD enforces a key to the header,
                    ' swapping the two Update calls would make the detail inserts fail.
                    sqlAdapterD.Update(sDataTableD)
                    ' Nothing is kept until this point. For example, with one header and three
                    ' lines, all four inserts become permanent together here. A failure on any of
                    ' them leaves the tables as they were before the call.
                    sqlTran.Commit()
                End Using

            End Using

            ' This is reached only after both Update calls returned and the connection was
            ' disposed.
            Success = True

        Catch ex As Exception
            ' Only the message text is passed back. The exception type and stack are dropped here.
            paramError = ex.Message
            Success = False
        End Try

        ' The result is False whenever the Catch ran, and True only when Commit was reached. In
        ' the True case paramError is left exactly as the caller passed it.
        Return Success

    End Function

End Class

' Copies supplier master rows, including tax and e-invoice registration fields, from the parent
' database into the branch database. DoSyncData fills a DataTable from a select procedure on
' ParentDBConnectionString, filtered by IsUpdateOnly "Y" and the date from GetLastSyncDateByType.
' It then opens DBConnectionString once and passes every column of each row to an add-or-update
' procedure as named parameters, advancing the progress text and bar per row. Failures in either
' phase set SyncStatus to Failed and append the message to SyncErrorLog; nothing is rethrown.
' RunProcess only defers to the base class.
Option Explicit On

Imports System.Data.SqlClient
Imports SmartAccLibrary

Public Class SyncAcSupplier
    Inherits SmartSyncBase

    Sub New()
        ' Marks this instance as the Supplier sync kind through the inherited
        ' AcClientSocketSyncID.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.Supplier
    End Sub

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step must run before the read below.
        MyBase.DoSyncData()
        Dim dt As New DataTable

        Dim conn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            conn.Open()
            Using adp As New SqlClient.SqlDataAdapter("pfSyncIMSAcSupplierSelect", conn)
                adp.SelectCommand.CommandType = CommandType.StoredProcedure
                ' A 600-second timeout (10 * 60) allows for a large supplier table.
                adp.SelectCommand.CommandTimeout = 10 * 60
                With adp.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The select is limited by the cutoff from GetLastSyncDateByType together with
                    ' IsUpdateOnly "Y".
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                End With
                adp.Fill(dt)
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Close runs in Finally so the read connection is released even if Open or Fill threw.
            conn.Close()
        End Try

        ' The target is DBConnectionString, while the read used ParentDBConnectionString, so rows
        ' move between two databases.
        Dim connMaster As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Supplier...")
            Dim currentRow As Integer = 0
            Dim maxRow As Integer = dt.Rows.Count
            pbarMaster.Properties.Maximum = maxRow
            pbarMaster.Position = 0
            connMaster.Open()
            ' A single connection is reused for all rows. Any exception leaves the loop at once,
            ' skips the remaining suppliers, and keeps those already written, because no
            ' transaction is opened.
            For Each dr As DataRow In dt.Rows
                currentRow += 1
                ' For example, the 7th of 40 rows shows "Sync Supplier [7 / 40]...".
                SetProgressText(String.Format("Sync Supplier [{0} / {1}]...", currentRow.ToString, maxRow.ToString))
                pbarMaster.Position += 1
                ' DoEvents keeps the form responsive and repaints progress during the long loop.
                Application.DoEvents()
                ' A new command is built for each row and disposed by Using; only the connection
                ' is shared.
                Using cmd As New SqlClient.SqlCommand("pfSyncIMSAcSupplierAddNewUpdateExists", connMaster)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 10 * 60
                    With cmd.Parameters


                        ' Every parameter name matches its column name in the row. A column
                        ' missing from the select result makes dr(...) throw and stops the loop.
                        .AddWithValue("AcSupplierID", dr("AcSupplierID").ToString)
                        .AddWithValue("AcSupplierName", dr("AcSupplierName").ToString)
                        .AddWithValue("AcTermID", dr("AcTermID").ToString)
                        .AddWithValue("AcCurrencyID", dr("AcCurrencyID").ToString)
                        .AddWithValue("AcSupGroupID", dr("AcSupGroupID").ToString)
                        ' The term, currency, group and user-defined group IDs are copied as text
                        ' from the same row, with nothing checked here.
                        .AddWithValue("AcSupUDGroupID", dr("AcSupUDGroupID").ToString)
                        .AddWithValue("BillingAddress1", dr("BillingAddress1").ToString)
                        .AddWithValue("BillingAddress2", dr("BillingAddress2").ToString)
                        .AddWithValue("BillingAddress3", dr("BillingAddress3").ToString)
                        .AddWithValue("BillingAddress4", dr("BillingAddress4").ToString)
                        .AddWithValue("BillingTel1", dr("BillingTel1").ToString)
                        .AddWithValue("BillingTel2", dr("BillingTel2").ToString)
                        .AddWithValue("BillingFax1", dr("BillingFax1").ToString)
                        .AddWithValue("BillingFax2", dr("BillingFax2").ToString)
                        .AddWithValue("BillingPostalCode", dr("BillingPostalCode").ToString)
                        .AddWithValue("BillingContact1", dr("BillingContact1").ToString)
                        .AddWithValue("BillingContact2", dr("BillingContact2").ToString)
                        .AddWithValue("BillingEmail", dr("BillingEmail").ToString)
                        .AddWithValue("BillingHomePage", dr("BillingHomePage").ToString)
                        ' Flag columns such as IsActive are sent as their text form; DBNull
                        ' becomes an empty string.
                        .AddWithValue("IsActive", dr("IsActive").ToString)
                        .AddWithValue("Notes", dr("Notes").ToString)
                        .AddWithValue("CreateBy", dr("CreateBy").ToString)
                        ' Convert.ToDateTime throws on DBNull, so a supplier without CreateDate or
                        ' EditDate ends the loop through the Catch.
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr("CreateDate")))
                        .AddWithValue("EditBy", dr("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(dr("EditDate")))
                        ' Stamp goes through Convert.ToInt32, which also throws on DBNull.
                        .AddWithValue("Stamp", Convert.ToInt32(dr("Stamp")))
                        ' GST registration fields and flags are passed as text.
                        .AddWithValue("IsGSTRegister", dr("IsGSTRegister").ToString)
                        .AddWithValue("GSTRegisterNumber", dr("GSTRegisterNumber").ToString)
                        .AddWithValue("IsGSTSelfBilled", dr("IsGSTSelfBilled").ToString)
                        .AddWithValue("GSTSelfBilledApprovalNumber", dr("GSTSelfBilledApprovalNumber").ToString)
                        .AddWithValue("BusinessRegisterNumber", dr("BusinessRegisterNumber").ToString)
                        .AddWithValue("AcTaxID", dr("AcTaxID").ToString)
                        .AddWithValue("AcSupplierNickName", dr("AcSupplierNickName").ToString)
                        ' The purchase price tax-inclusive flag and the SKU purchase flag are sent
                        ' as text like the other flags.
                        .AddWithValue("PurchasePriceIsGSTInclusive", dr("PurchasePriceIsGSTInclusive").ToString)
                        .AddWithValue("IsPurchaseStockBySKU", dr("IsPurchaseStockBySKU").ToString)
                        .AddWithValue("BillingBankAccountInfo", dr("BillingBankAccountInfo").ToString)

                        ' SST-era tax registration numbers and the SST tax ID follow the GST
                        ' fields; nulls become empty strings.
                        .AddWithValue("TaxSLTRegistrationNo", dr("TaxSLTRegistrationNo").ToString)
                        .AddWithValue("TaxSVTRegistrationNo", dr("TaxSVTRegistrationNo").ToString)
                        .AddWithValue("AcTaxIDSST", dr("AcTaxIDSST").ToString)
                        .AddWithValue("SSTExemptionCertNumber", dr("SSTExemptionCertNumber").ToString)
                        .AddWithValue("FastOrderDataSource", dr("FastOrderDataSource").ToString)
                        ' E-invoice registration identity fields are passed as text.
                        .AddWithValue("EInvoiceRegName", dr("EInvoiceRegName").ToString)
                        .AddWithValue("EInvoiceRegTIN", dr("EInvoiceRegTIN").ToString)
                        .AddWithValue("EInvoiceRegNumber", dr("EInvoiceRegNumber").ToString)
                        .AddWithValue("EInvoiceIsMalaysian", dr("EInvoiceIsMalaysian").ToString)
                        .AddWithValue("EInvoiceRegType", dr("EInvoiceRegType").ToString)

                        ' One registration number column per identity document type; each is sent
                        ' separately, and an absent one arrives as an empty string.
                        .AddWithValue("EInvoiceRegNumber_NRIC", dr("EInvoiceRegNumber_NRIC").ToString)
                        .AddWithValue("EInvoiceRegNumber_PASSPORT", dr("EInvoiceRegNumber_PASSPORT").ToString)
                        .AddWithValue("EInvoiceRegNumber_BRN", dr("EInvoiceRegNumber_BRN").ToString)
                        .AddWithValue("EInvoiceRegNumber_ARMY", dr("EInvoiceRegNumber_ARMY").ToString)
                        .AddWithValue("EInvoiceRegSSTNumber", dr("EInvoiceRegSSTNumber").ToString)
                        .AddWithValue("EInvoiceRegTourismTaxRegNumber", dr("EInvoiceRegTourismTaxRegNumber").ToString)
                        .AddWithValue("EInvoiceRegEmail", dr("EInvoiceRegEmail").ToString)
                        .AddWithValue("AcEInvoiceSupplierMSICID", dr("AcEInvoiceSupplierMSICID").ToString)
                        .AddWithValue("EInvoiceRegBusinessActivityDescription", dr("EInvoiceRegBusinessActivityDescription").ToString)
                        .AddWithValue("EInvoiceRegContactNumber", dr("EInvoiceRegContactNumber").ToString)

                        ' The structured e-invoice address, whose state and country are sent as
                        ' IDs.
                        .AddWithValue("EInvoiceAddressLine0", dr("EInvoiceAddressLine0").ToString)
                        .AddWithValue("EInvoiceAddressLine1", dr("EInvoiceAddressLine1").ToString)
                        .AddWithValue("EInvoiceAddressLine2", dr("EInvoiceAddressLine2").ToString)
                        .AddWithValue("EInvoiceAddressPostalZone", dr("EInvoiceAddressPostalZone").ToString)
                        .AddWithValue("EInvoiceAddressCityName", dr("EInvoiceAddressCityName").ToString)
                        .AddWithValue("AcEInvoiceAddressStateID", dr("AcEInvoiceAddressStateID").ToString)
                        .AddWithValue("AcEInvoiceAddressCountryID", dr("AcEInvoiceAddressCountryID").ToString)

                        ' TIN validation settings, result and captured request and response bodies
                        ' are copied as text.
                        .AddWithValue("EInvoiceIsEnabledTINValidation", dr("EInvoiceIsEnabledTINValidation").ToString)
                        .AddWithValue("EInvoiceIsEnabledAutoTINValidation", dr("EInvoiceIsEnabledAutoTINValidation").ToString)
                        .AddWithValue("EInvoiceIsTINValidateSuccess", dr("EInvoiceIsTINValidateSuccess").ToString)
                        ' This value is passed raw with no ToString or Convert, so a DBNull
                        ' reaches the procedure as a database null instead of throwing or becoming
                        ' an empty string.
                        .AddWithValue("EInvoiceTINValidateDateTime", dr("EInvoiceTINValidateDateTime"))
                        .AddWithValue("EInvoiceTINValidateBy", dr("EInvoiceTINValidateBy").ToString)
                        .AddWithValue("EInvoiceTINValidateRequestBody", dr("EInvoiceTINValidateRequestBody").ToString)
                        .AddWithValue("EInvoiceTINValidateResponseBody", dr("EInvoiceTINValidateResponseBody").ToString)
                        .AddWithValue("EInvoiceTINValidateResponseStatus", dr("EInvoiceTINValidateResponseStatus").ToString)
                        .AddWithValue("EInvoiceTINValidateProcessLog", dr("EInvoiceTINValidateProcessLog").ToString)

                        ' The self-billed supplier flag is the last parameter.
                        .AddWithValue("EInvoiceIsSelfBilledSupplier", dr("EInvoiceIsSelfBilledSupplier").ToString)

                    End With
                    ' One procedure call per supplier; the procedure chooses between insert and
                    ' update.
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' The error is recorded on the instance, so callers must check SyncStatus and
            ' SyncErrorLog rather than catch an exception.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            connMaster.Close()
        End Try
    End Sub

End Class

' Pushes cash-sale records from the local SQL Server database into the accounting system through
' its COM business objects. DoSyncData loads the pending documents with one stored procedure. For
' each document it reads the item lines and payment rows, clears any earlier copy with
' DoDeleteTransactionByDocumentNo, and rebuilds it. A zero or positive total becomes a cash sale
' with receipts, and a negative total becomes a credit note with refunds. DoCreate_AR_PM and
' DoCreate_AR_CF number receipts and refunds as "document__n", which is the prefix the matching
' delete methods later search for. A stored procedure then records each uploaded document, and a
' failed document has its upload row removed instead.
Imports System.Text
Imports System.Data.SqlClient

Imports Newtonsoft.Json
Imports DevExpress.XtraEditors
Imports DevExpress.XtraWizard
Imports Atp.FileSystem
Imports GalsaRoAPIUtils

''' <summary>
''' SyncStatus is only ever set to Failed in this class. A failure on any single document therefore
''' marks the whole run failed, while the remaining documents are still processed.
''' </summary>
Public Class SQLAccountingTaskRun_Upload_Cash_Sales
    Inherits SQLAccountingTaskBase

    ''' <summary>
    ''' Passes the COM server, by reference, and the trigger method straight to the base
    ''' implementation.
    ''' </summary>
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The task ID set here is what the selection stored procedure receives as AcSQLAccTaskID, so
    ''' it must hold this value before DoSyncData runs.
    ''' </summary>
    Sub New()
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_CASH_SALES
    End Sub

    ''' <summary>
    ''' Works in two phases on one connection object, closed and reopened between them. The read
    ''' phase fills dtSelectResult, and the write phase walks it document by document. If the read
    ''' fails, the run is marked failed and the write phase loops over whatever the table holds,
    ''' which is nothing if Fill never ran. Each document has its own Try, so one bad document is
    ''' logged and cleaned up while the loop moves on.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtSelectResult As New DataTable
        Dim sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            sqlConn.Open()

            ' The pending documents come from a stored procedure keyed on project, task and a
            ' last-sync date, with IsUpdateOnly passed as the fixed flag "Y".
            Using sqlCmd As New SqlClient.SqlDataAdapter("pfSyncSQLAccAcCSMSelect", sqlConn)
                sqlCmd.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds is the timeout used for every local SQL command in this file.
                sqlCmd.SelectCommand.CommandTimeout = 600

                With sqlCmd.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", AcSQLAccTaskID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With

                sqlCmd.Fill(dtSelectResult)

            End Using

        Catch ex As Exception
            ' Logging here does not stop the method; control falls through to the write phase
            ' below.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            sqlConn.Close()
        End Try

        Try
            ' Reopened for the write phase. Every per-document read, the upload record and the
            ' error-path delete all share this one connection until the Finally at the end.
            sqlConn.Open()

            SetProgressText(String.Format("Sync Cash Sales..."))

            Dim iProcessCount As Integer = 0
            Dim iRecordCount As Integer = dtSelectResult.Rows.Count
            ' The bar's range is the document count. With zero rows the bar stays at 0 and the
            ' loop body never runs.
            pbarMaster.Properties.Maximum = iRecordCount
            pbarMaster.Position = 0

            For Each drData As DataRow In dtSelectResult.Rows
                iProcessCount += 1

                SetProgressText(String.Format("Sync Cash Sales [{0} / {1}]...", iProcessCount.ToString, iRecordCount.ToString))
                pbarMaster.Position += 1
                ' Lets the form repaint the progress text and bar while this long loop holds the
                ' thread.
                Application.DoEvents()

                ' Any exception from here to the upload record sends this one document to the
                ' catch below, which logs it and removes its upload row.
                Try
                    ' Columns are read once into locals. CDate and CDec throw on DBNull, so a null
                    ' date or amount column fails the document before anything is sent to the
                    ' accounting system.
                    Dim strDocumentNo As String = drData("DocumentNo").ToString
                    Dim strAcLocationID As String = drData("AcLocationID").ToString
                    Dim strAcCompanyID As String = drData("AcCompanyID").ToString
                    Dim strAcCustomerID As String = drData("AcCustomerID").ToString

                    ' Only the last 10 characters of the customer ID are kept and used as the
                    ' customer code on the document and its payments, for example "ABC0123456789"
                    ' (13 characters) becomes "0123456789". IDs of 10 characters or fewer pass
                    ' unchanged.
                    If strAcCustomerID.Length > 10 Then
                        strAcCustomerID = strAcCustomerID.Substring(strAcCustomerID.Length - 10)
                    End If

                    Dim strAcCustomerName As String = drData("AcCustomerName").ToString
                    Dim strAcSalesmanID As String = drData("AcSalesmanID").ToString
                    Dim dDocumentDate As Date = CDate(drData("DocumentDate"))
                    Dim strDocumentRemark As String = drData("DocumentRemark").ToString
                    Dim fAmountFinal As Decimal = CDec(drData("AmountFinal"))

                    Dim strShipToAttention As String = drData("ShipToAttention").ToString
                    Dim strShipToAddress1 As String = drData("ShipToAddress1").ToString
                    Dim strShipToAddress2 As String = drData("ShipToAddress2").ToString
                    Dim strShipToAddress3 As String = drData("ShipToAddress3").ToString
                    Dim strShipToAddress4 As String = drData("ShipToAddress4").ToString
                    Dim strShipToPhone1 As String = drData("ShipToPhone1").ToString
                    Dim strShipToFax As String = drData("ShipToFax").ToString

                    Dim fAmountCentBalance As Decimal = CDec(drData("AmountCentBalance"))
                    Dim fAmountCustDiscount As Decimal = CDec(drData("AmountDiscount"))
                    ' Only the exact string "Y" gives True; "N", an empty value, DBNull or a
                    ' lowercase "y" all give False.
                    Dim bIsServiceChargeCompoundTax As Boolean = drData("IsServiceChargeCompoundTax").ToString.Equals("Y")
                    Dim fAmountServiceChargeWithGSTAmount As Decimal = CDec(drData("AmountServiceChargeWithGSTAmount"))
                    Dim fAmountServiceChargeWithoutGSTAmount As Decimal = CDec(drData("AmountServiceChargeWithoutGSTAmount"))
                    Dim strAcTaxIDServiceCharge As String = drData("AcTaxIDServiceCharge").ToString
                    Dim fAcTaxIDServiceCharge_TaxPercent As Decimal = CDec(drData("AcTaxIDServiceCharge_TaxPercent"))
                    Dim fAmountOtherBalance As Decimal = CDec(drData("AmountOtherBalance"))

                    Dim strAccountNoSalesCashCollect As String = drData("AccountNoSalesCashCollect").ToString

                    ' The sign of the final amount picks the document kind: 0 or 12.50 makes a
                    ' cash sale, and -12.50 makes a credit note. The later branches test this
                    ' string, not the amount.
                    Dim strSLDocType As String = "CASH SALES"
                    If fAmountFinal < 0 Then
                        strSLDocType = "CREDIT NOTE"
                    End If

                    SetProgressText(String.Format("Sync Cash Sales: {0} [{1} / {2}]...", strDocumentNo, iProcessCount.ToString, iRecordCount.ToString))
                    Application.DoEvents()

                    ' Both tables are built fresh for each document, so no lines or payments carry
                    ' over from the previous row.
                    Dim dtCSD As New DataTable
                    Dim dtCSM As New DataTable

                    ' Item lines are read in ItemNo order, and each ItemNo later becomes the
                    ' line's Seq in the accounting document.
                    Using sqlCmd As New SqlClient.SqlDataAdapter("SELECT * FROM AcCSD WHERE Documentno = @DocumentNo ORDER BY ItemNo", sqlConn)
                        sqlCmd.SelectCommand.CommandType = CommandType.Text
                        sqlCmd.SelectCommand.CommandTimeout = 600

                        sqlCmd.SelectCommand.Parameters.AddWithValue("DocumentNo", strDocumentNo)
                        sqlCmd.Fill(dtCSD)
                    End Using
                    ' Each payment row carries its payment type and the payment account mapped for
                    ' the document's company. A payment whose code has no mapping for that company
                    ' is dropped by the inner join and is never posted.
                    Using sqlCmd As New SqlClient.SqlDataAdapter("SELECT p.PaymentType, m.AccountPayment, a.* FROM AcCSMPayment a JOIN AcPayment p ON p.AcPaymentCode = a.AcPaymentCode JOIN AcCompanyDefAccPayment m ON m.AcPaymentCode = p.AcPaymentCode WHERE a.DocumentNo = @DocumentNo AND m.AcCompanyID = @AcCompanyID ORDER BY a.ItemNo", sqlConn)
                        sqlCmd.SelectCommand.CommandType = CommandType.Text
                        sqlCmd.SelectCommand.CommandTimeout = 600

                        With sqlCmd.SelectCommand.Parameters
                            .AddWithValue("DocumentNo", strDocumentNo)
                            .AddWithValue("AcCompanyID", strAcCompanyID)
                        End With

                        sqlCmd.Fill(dtCSM)
                    End Using

                    ' Runs before the existence check below, so a re-sync replaces whatever an
                    ' earlier run posted for this number. Both cash-sale and credit-note records
                    ' are cleared whichever kind is about to be built, so a document whose total
                    ' changed sign does not leave the other kind behind.
                    DoDeleteTransactionByDocumentNo(strDocumentNo)

                    If strSLDocType = "CASH SALES" Then
                        '---------------------
                        'Create AR_CS
                        '---------------------
                        Dim oARCS, oARCSMain, oARCSDetail As Object

                        ' Gets the cash-sale business object, then its header dataset and detail
                        ' dataset by name. Fields are written on these datasets and the business
                        ' object saves them together.
                        oARCS = MyComServer.BizObjects.Find("SL_CS")
                        oARCSMain = oARCS.DataSets.Find("MainDataSet")
                        oARCSDetail = oARCS.DataSets.Find("cdsDocDetail")

                        ' DBNull from FindKeyByRef means no document with this number exists,
                        ' which the delete above normally ensures. If one still exists, no
                        ' document or payment is created, but the upload is still recorded after
                        ' this block.
                        If IsDBNull(oARCS.FindKeyByRef("DocNo", strDocumentNo)) Then
                            ' New starts a fresh document; header fields are filled before any
                            ' detail row is appended.
                            oARCS.[New]()

                            ' Every new header and detail row in this file is given -1 as its key
                            ' rather than a chosen value.
                            oARCSMain.FindField("DocKey").value = -1
                            oARCSMain.FindField("DocNo").AsString = strDocumentNo
                            ' Both the document date and the posting date take the POS document
                            ' date.
                            oARCSMain.FindField("DocDate").value = dDocumentDate
                            oARCSMain.FindField("PostDate").value = dDocumentDate
                            ' Uses the truncated 10-character customer code, the same code later
                            ' passed to the payment documents.
                            oARCSMain.FindField("Code").AsString = strAcCustomerID
                            oARCSMain.FindField("CompanyName").AsString = strAcCustomerName
                            oARCSMain.FindField("ATTENTION").AsString = strShipToAttention
                            oARCSMain.FindField("Address1").AsString = strShipToAddress1
                            oARCSMain.FindField("Address2").AsString = strShipToAddress2
                            oARCSMain.FindField("Address3").AsString = strShipToAddress3
                            oARCSMain.FindField("Address4").AsString = strShipToAddress4
                            oARCSMain.FindField("Phone1").AsString = strShipToPhone1
                            oARCSMain.FindField("Fax1").AsString = strShipToFax

                            oARCSMain.FindField("Description").AsString = strDocumentRemark
                            ' The location ID is written as the header Project and as both Project
                            ' and Location on every detail line.
                            oARCSMain.FindField("Project").AsString = strAcLocationID
                            oARCSMain.FindField("Agent").AsString = strAcSalesmanID
                            oARCSMain.FindField("DOCREF1").AsString = "Smart-Acc GalsaRo"

                            ' Each item line goes through the same steps: Append, field writes,
                            ' then Post. The document is saved once after all lines, including the
                            ' extra charge lines below.
                            For Each drCSD As DataRow In dtCSD.Rows
                                ' A new builder for each line, so the rethrown message describes
                                ' only the line that failed.
                                Dim sbErrorLog As New StringBuilder

                                Try
                                    Dim bItemIsGSTInclusive As Boolean = drCSD("ItemIsGSTInclusive").ToString.Equals("Y")

                                    ' The item context is recorded before any field is written, so
                                    ' even a failed Append reports which ItemNo, stock code and
                                    ' UOM broke. vbNewLine fills the {3} separator slots.
                                    sbErrorLog.AppendFormat("ItemNo: {0}{3}ItemCode: {1}{3}UOM: {2}{3}", drCSD("ItemNo").ToString, drCSD("AcStockID").ToString, drCSD("AcStockUOMID").ToString, vbNewLine)

                                    oARCSDetail.Append

                                    oARCSDetail.FindField("DtlKey").value = -1
                                    oARCSDetail.FindField("DocKey").value = -1
                                    oARCSDetail.FindField("Seq").value = CInt(drCSD("ItemNo"))
                                    oARCSDetail.FindField("ItemCode").AsString = drCSD("AcStockID").ToString
                                    oARCSDetail.FindField("Description").AsString = drCSD("ItemNotes").ToString
                                    oARCSDetail.FindField("UOM").AsString = drCSD("AcStockUOMID").ToString
                                    oARCSDetail.FindField("Qty").AsFloat = CDec(drCSD("ItemQuantity"))
                                    oARCSDetail.FindField("Tax").AsString = drCSD("AcTaxID").ToString
                                    ' The percentage is passed as text with a percent sign
                                    ' appended, for example an ItemGSTPercent of 6 becomes "6%".
                                    oARCSDetail.FindField("TaxRate").AsString = String.Format("{0}%", drCSD("ItemGSTPercent").ToString)

                                    ' Both discount columns are converted whichever branch runs,
                                    ' so DBNull in either one fails the line.
                                    Dim fItemDiscountAmountWithGST As Decimal = CDec(drCSD("ItemDiscountAmountWithGST"))
                                    Dim fItemDiscountAmountWithoutGST As Decimal = CDec(drCSD("ItemDiscountAmountWithoutGST"))

                                    ' A tax-inclusive line takes price, discount and total from
                                    ' the with-GST columns; otherwise the without-GST columns are
                                    ' used. TaxAmt is ItemGSTAmount in both cases.
                                    If bItemIsGSTInclusive Then
                                        oARCSDetail.FindField("TaxInclusive").value = 1
                                        oARCSDetail.FindField("UnitPrice").AsFloat = CDec(drCSD("ItemPriceWithGST"))

                                        ' A nonzero discount is sent as the column's own text, for
                                        ' example "2.50"; a zero discount sends an empty string
                                        ' instead of "0".
                                        If fItemDiscountAmountWithGST <> 0D Then
                                            oARCSDetail.FindField("Disc").AsString = drCSD("ItemDiscountAmountWithGST").ToString
                                        Else
                                            oARCSDetail.FindField("Disc").AsString = String.Empty
                                        End If

                                        oARCSDetail.FindField("TaxAmt").AsFloat = CDec(drCSD("ItemGSTAmount"))
                                        oARCSDetail.FindField("Amount").AsFloat = CDec(drCSD("ItemTotalWithGST"))
                                    Else
                                        ' Mirrors the inclusive branch, using the without-GST
                                        ' price, discount and total.
                                        oARCSDetail.FindField("TaxInclusive").value = 0
                                        oARCSDetail.FindField("UnitPrice").AsFloat = CDec(drCSD("ItemPriceWithoutGST"))

                                        If fItemDiscountAmountWithoutGST <> 0D Then
                                            oARCSDetail.FindField("Disc").AsString = drCSD("ItemDiscountAmountWithoutGST").ToString
                                        Else
                                            oARCSDetail.FindField("Disc").AsString = String.Empty
                                        End If

                                        oARCSDetail.FindField("TaxAmt").AsFloat = CDec(drCSD("ItemGSTAmount"))
                                        oARCSDetail.FindField("Amount").AsFloat = CDec(drCSD("ItemTotalWithoutGST"))
                                    End If

                                    ' The same location fills Project and Location on each line,
                                    ' matching the header Project.
                                    oARCSDetail.FindField("Project").AsString = strAcLocationID
                                    oARCSDetail.FindField("Location").AsString = strAcLocationID

                                    oARCSDetail.Post
                                Catch ex As Exception
                                    ' Wraps the server's message with the item context and
                                    ' rethrows. This abandons the whole document before Save, and
                                    ' the outer per-document catch then logs it and deletes its
                                    ' upload row.
                                    sbErrorLog.AppendLine(ex.Message)
                                    Throw New Exception(sbErrorLog.ToString)
                                End Try
                            Next drCSD

                            ' The service charge line is added only when the with-GST service
                            ' charge amount is nonzero. The without-GST figure is not checked
                            ' here.
                            If fAmountServiceChargeWithGSTAmount <> 0D Then
                                oARCSDetail.Append

                                oARCSDetail.FindField("DtlKey").value = -1
                                oARCSDetail.FindField("DocKey").value = -1
                                ' The fixed Seq values 2000, 2100, 2150 and 2200 put the service
                                ' charge, cent rounding, bill discount and other-balance lines
                                ' after the item lines, as long as item numbers stay below 2000.
                                oARCSDetail.FindField("Seq").value = 2000
                                oARCSDetail.FindField("Description").AsString = "SERVICE CHARGE"
                                oARCSDetail.FindField("Qty").AsFloat = 1
                                oARCSDetail.FindField("Tax").AsString = strAcTaxIDServiceCharge
                                ' Built from a Decimal, so the text keeps the stored scale: 10
                                ' gives "10%" while 10.00 gives "10.00%".
                                oARCSDetail.FindField("TaxRate").AsString = String.Format("{0}%", fAcTaxIDServiceCharge_TaxPercent.ToString)
                                oARCSDetail.FindField("ItemCode").AsString = "SERVICE CHARGE"
                                oARCSDetail.FindField("UOM").AsString = "UNIT"

                                ' The compound-tax flag decides whether the charge is posted
                                ' tax-inclusive at the with-GST amount or tax-exclusive at the
                                ' without-GST amount.
                                If bIsServiceChargeCompoundTax Then
                                    oARCSDetail.FindField("TaxInclusive").value = 1
                                    oARCSDetail.FindField("UnitPrice").AsFloat = CDec(drData("AmountServiceChargeWithGSTAmount"))
                                    oARCSDetail.FindField("Disc").AsString = String.Empty

                                    ' The GST portion comes from AmountServiceChargeGSTAmount,
                                    ' which is read only here. DBNull in that column fails the
                                    ' document only when a service charge line is written.
                                    oARCSDetail.FindField("TaxAmt").AsFloat = CDec(drData("AmountServiceChargeGSTAmount"))
                                    oARCSDetail.FindField("Amount").AsFloat = CDec(drData("AmountServiceChargeWithGSTAmount"))
                                Else
                                    oARCSDetail.FindField("TaxInclusive").value = 0
                                    oARCSDetail.FindField("UnitPrice").AsFloat = CDec(drData("AmountServiceChargeWithoutGSTAmount"))
                                    oARCSDetail.FindField("Disc").AsString = String.Empty

                                    oARCSDetail.FindField("TaxAmt").AsFloat = CDec(drData("AmountServiceChargeGSTAmount"))
                                    oARCSDetail.FindField("Amount").AsFloat = CDec(drData("AmountServiceChargeWithoutGSTAmount"))
                                End If

                                oARCSDetail.FindField("Project").AsString = strAcLocationID
                                oARCSDetail.FindField("Location").AsString = strAcLocationID

                                oARCSDetail.Post
                            End If

                            ' The cent rounding goes in as a one-unit line with no tax. Price and
                            ' amount are the stored balance as is, so -0.02 gives a UnitPrice and
                            ' Amount of -0.02.
                            If fAmountCentBalance <> 0D Then
                                oARCSDetail.Append

                                oARCSDetail.FindField("DtlKey").value = -1
                                oARCSDetail.FindField("DocKey").value = -1
                                oARCSDetail.FindField("Seq").value = 2100
                                oARCSDetail.FindField("Description").AsString = "ROUND CENT"
                                oARCSDetail.FindField("Qty").AsFloat = 1
                                oARCSDetail.FindField("Tax").AsString = String.Empty
                                oARCSDetail.FindField("TaxRate").AsString = String.Empty
                                oARCSDetail.FindField("ItemCode").AsString = "ROUND CENT"
                                oARCSDetail.FindField("UOM").AsString = "UNIT"

                                oARCSDetail.FindField("TaxInclusive").value = 0
                                oARCSDetail.FindField("UnitPrice").AsFloat = CDec(drData("AmountCentBalance"))
                                oARCSDetail.FindField("Disc").AsString = String.Empty

                                oARCSDetail.FindField("TaxAmt").AsFloat = 0
                                oARCSDetail.FindField("Amount").AsFloat = CDec(drData("AmountCentBalance"))

                                oARCSDetail.FindField("Project").AsString = strAcLocationID
                                oARCSDetail.FindField("Location").AsString = strAcLocationID

                                oARCSDetail.Post
                            End If

                            ' The bill discount line keeps the discount positive as UnitPrice and
                            ' negates only Amount. For example, an AmountDiscount of 5.00 gives a
                            ' UnitPrice of 5.00 and an Amount of -5.00, which lowers the document
                            ' total.
                            If fAmountCustDiscount <> 0D Then
                                oARCSDetail.Append

                                oARCSDetail.FindField("DtlKey").value = -1
                                oARCSDetail.FindField("DocKey").value = -1
                                oARCSDetail.FindField("Seq").value = 2150
                                oARCSDetail.FindField("Description").AsString = "BILL DISCOUNT"
                                oARCSDetail.FindField("Qty").AsFloat = 1
                                oARCSDetail.FindField("Tax").AsString = String.Empty
                                oARCSDetail.FindField("TaxRate").AsString = String.Empty
                                oARCSDetail.FindField("ItemCode").AsString = "BILL DISCOUNT"
                                oARCSDetail.FindField("UOM").AsString = "UNIT"

                                oARCSDetail.FindField("TaxInclusive").value = 0
                                oARCSDetail.FindField("UnitPrice").AsFloat = CDec(drData("AmountDiscount"))
                                oARCSDetail.FindField("Disc").AsString = String.Empty

                                oARCSDetail.FindField("TaxAmt").AsFloat = 0
                                oARCSDetail.FindField("Amount").AsFloat = -1D * CDec(drData("AmountDiscount"))

                                oARCSDetail.FindField("Project").AsString = strAcLocationID
                                oARCSDetail.FindField("Location").AsString = strAcLocationID

                                oARCSDetail.Post
                            End If

                            ' The other-balance line, labelled as the value by which a sales
                            ' voucher exceeds the bill, is posted as the stored amount with no
                            ' tax, for example 3.00 adds 3.00.
                            If fAmountOtherBalance <> 0D Then
                                oARCSDetail.Append

                                oARCSDetail.FindField("DtlKey").value = -1
                                oARCSDetail.FindField("DocKey").value = -1
                                oARCSDetail.FindField("Seq").value = 2200
                                oARCSDetail.FindField("Description").AsString = "SALES VOUCHER EXCEED VALUE"
                                oARCSDetail.FindField("Qty").AsFloat = 1
                                oARCSDetail.FindField("Tax").AsString = String.Empty
                                oARCSDetail.FindField("TaxRate").AsString = String.Empty
                                oARCSDetail.FindField("ItemCode").AsString = "OTHER BALANCE"
                                oARCSDetail.FindField("UOM").AsString = "UNIT"

                                oARCSDetail.FindField("TaxInclusive").value = 0
                                oARCSDetail.FindField("UnitPrice").AsFloat = CDec(drData("AmountOtherBalance"))
                                oARCSDetail.FindField("Disc").AsString = String.Empty

                                oARCSDetail.FindField("TaxAmt").AsFloat = 0
                                oARCSDetail.FindField("Amount").AsFloat = CDec(drData("AmountOtherBalance"))

                                oARCSDetail.FindField("Project").AsString = strAcLocationID
                                oARCSDetail.FindField("Location").AsString = strAcLocationID

                                oARCSDetail.Post
                            End If

                            ' All header and detail changes are saved in one call, then the object
                            ' is closed before any payment is created.
                            oARCS.Save
                            oARCS.close

                            '---------------------
                            'Create AR_PM
                            '---------------------
                            Dim iPaymentCount As Integer = 1
                            ' Non-cash payments are taken in ItemNo order, and each positive one
                            ' becomes its own receipt numbered after the document.
                            For Each drCSM As DataRow In dtCSM.Select("PaymentType <> 'CASH'", "ItemNo")
                                Dim fAmount As Decimal = CDec(drCSM("Amount"))
                                Dim strAccountNo As String = drCSM("AccountPayment").ToString

                                If fAmount > 0D Then
                                    ' Zero and negative payment rows are skipped, but the counter
                                    ' below still advances.
                                    DoCreate_AR_PM(strDocumentNo, iPaymentCount, strAcCustomerID, dDocumentDate, strAccountNo, fAmount, strAcLocationID)
                                End If

                                ' The counter advances for skipped rows too, so numbers can have
                                ' gaps. For example, payments of 50, 0 and 30 produce receipts
                                ' "__1" and "__3", and a cash receipt would then be "__4".
                                iPaymentCount += 1
                            Next drCSM

                            '"CASH" Payment
                            Dim fAmountCash As Decimal = CDec(drData("AmountCash"))
                            ' Cash actually kept is the cash tendered minus the change returned.
                            ' For example, 100.00 tendered with 12.50 change gives a cash receipt
                            ' of 87.50, posted to the company's cash-collection account.
                            Dim fAmountChange As Decimal = CDec(drData("AmountChange"))
                            Dim fAmountCashActual As Decimal = fAmountCash - fAmountChange

                            ' No cash receipt is made when change equals or exceeds the cash
                            ' tendered, including the case where both are 0.
                            If fAmountCashActual > 0D Then
                                DoCreate_AR_PM(strDocumentNo, iPaymentCount, strAcCustomerID, dDocumentDate, strAccountNoSalesCashCollect, fAmountCashActual, strAcLocationID)
                            End If
                        End If

                    ElseIf strSLDocType = "CREDIT NOTE" Then
                        '---------------------
                        'Create AR_CN
                        '---------------------
                        Dim oARCN, oARCNMain, oARCNDetail As Object

                        ' Same structure as the cash sale, built on the credit-note business
                        ' object. Quantities and amounts are written with their signs reversed.
                        oARCN = MyComServer.BizObjects.Find("SL_CN")
                        oARCNMain = oARCN.DataSets.Find("MainDataSet")
                        oARCNDetail = oARCN.DataSets.Find("cdsDocDetail")

                        ' Same existence test as for cash sales. If a credit note with this number
                        ' still exists, nothing is created or refunded here.
                        If IsDBNull(oARCN.FindKeyByRef("DocNo", strDocumentNo)) Then
                            oARCN.[New]()

                            oARCNMain.FindField("DocKey").value = -1
                            oARCNMain.FindField("DocNo").AsString = strDocumentNo
                            oARCNMain.FindField("DocDate").value = dDocumentDate
                            oARCNMain.FindField("PostDate").value = dDocumentDate
                            oARCNMain.FindField("Code").AsString = strAcCustomerID
                            oARCNMain.FindField("CompanyName").AsString = strAcCustomerName
                            oARCNMain.FindField("ATTENTION").AsString = strShipToAttention
                            oARCNMain.FindField("Address1").AsString = strShipToAddress1
                            oARCNMain.FindField("Address2").AsString = strShipToAddress2
                            oARCNMain.FindField("Address3").AsString = strShipToAddress3
                            oARCNMain.FindField("Address4").AsString = strShipToAddress4
                            oARCNMain.FindField("Phone1").AsString = strShipToPhone1
                            oARCNMain.FindField("Fax1").AsString = strShipToFax

                            oARCNMain.FindField("Description").AsString = strDocumentRemark
                            oARCNMain.FindField("Project").AsString = strAcLocationID
                            oARCNMain.FindField("Agent").AsString = strAcSalesmanID
                            oARCNMain.FindField("DOCREF1").AsString = "Smart-Acc GalsaRo"

                            ' Unlike the cash-sale loop, lines here have no per-line Try. A
                            ' failing line reaches the per-document catch with only the server's
                            ' message and no item context.
                            For Each drCSD As DataRow In dtCSD.Rows
                                Dim bItemIsGSTInclusive As Boolean = drCSD("ItemIsGSTInclusive").ToString.Equals("Y")

                                oARCNDetail.Append

                                oARCNDetail.FindField("DtlKey").value = -1
                                oARCNDetail.FindField("DocKey").value = -1
                                oARCNDetail.FindField("Seq").value = CInt(drCSD("ItemNo"))
                                oARCNDetail.FindField("ItemCode").AsString = drCSD("AcStockID").ToString
                                oARCNDetail.FindField("Description").AsString = drCSD("ItemNotes").ToString
                                oARCNDetail.FindField("UOM").AsString = drCSD("AcStockUOMID").ToString
                                ' Quantity is multiplied by -1, so a stored quantity of -2 becomes
                                ' 2 on the credit note.
                                oARCNDetail.FindField("Qty").AsFloat = CDec(drCSD("ItemQuantity")) * -1D
                                oARCNDetail.FindField("Tax").AsString = drCSD("AcTaxID").ToString
                                oARCNDetail.FindField("TaxRate").AsString = String.Format("{0}%", drCSD("ItemGSTPercent").ToString)

                                Dim fItemDiscountAmountWithGST As Decimal = CDec(drCSD("ItemDiscountAmountWithGST"))
                                Dim fItemDiscountAmountWithoutGST As Decimal = CDec(drCSD("ItemDiscountAmountWithoutGST"))

                                If bItemIsGSTInclusive Then
                                    oARCNDetail.FindField("TaxInclusive").value = 1
                                    ' UnitPrice keeps its stored sign. Only Qty, TaxAmt and Amount
                                    ' are multiplied by -1.
                                    oARCNDetail.FindField("UnitPrice").AsFloat = CDec(drCSD("ItemPriceWithGST"))

                                    If fItemDiscountAmountWithGST <> 0D Then
                                        oARCNDetail.FindField("Disc").AsString = drCSD("ItemDiscountAmountWithGST").ToString
                                    Else
                                        oARCNDetail.FindField("Disc").AsString = String.Empty
                                    End If

                                    ' For example, an ItemGSTAmount of -0.60 and an
                                    ' ItemTotalWithGST of -10.60 become 0.60 and 10.60.
                                    oARCNDetail.FindField("TaxAmt").AsFloat = CDec(drCSD("ItemGSTAmount")) * -1D
                                    oARCNDetail.FindField("Amount").AsFloat = CDec(drCSD("ItemTotalWithGST")) * -1D
                                Else
                                    oARCNDetail.FindField("TaxInclusive").value = 0
                                    oARCNDetail.FindField("UnitPrice").AsFloat = CDec(drCSD("ItemPriceWithoutGST"))

                                    If fItemDiscountAmountWithoutGST <> 0D Then
                                        oARCNDetail.FindField("Disc").AsString = drCSD("ItemDiscountAmountWithoutGST").ToString
                                    Else
                                        oARCNDetail.FindField("Disc").AsString = String.Empty
                                    End If

                                    oARCNDetail.FindField("TaxAmt").AsFloat = CDec(drCSD("ItemGSTAmount")) * -1D
                                    oARCNDetail.FindField("Amount").AsFloat = CDec(drCSD("ItemTotalWithoutGST")) * -1D
                                End If

                                oARCNDetail.FindField("Project").AsString = strAcLocationID
                                oARCNDetail.FindField("Location").AsString = strAcLocationID

                                oARCNDetail.Post
                            Next drCSD

                            ' Same service charge line as on the cash sale, with Qty kept at 1 and
                            ' TaxAmt and Amount multiplied by -1.
                            If fAmountServiceChargeWithGSTAmount <> 0D Then
                                oARCNDetail.Append

                                oARCNDetail.FindField("DtlKey").value = -1
                                oARCNDetail.FindField("DocKey").value = -1
                                oARCNDetail.FindField("Seq").value = 2000
                                oARCNDetail.FindField("Description").AsString = "SERVICE CHARGE"
                                oARCNDetail.FindField("Qty").AsFloat = 1
                                oARCNDetail.FindField("Tax").AsString = strAcTaxIDServiceCharge
                                oARCNDetail.FindField("TaxRate").AsString = String.Format("{0}%", fAcTaxIDServiceCharge_TaxPercent.ToString)
                                oARCNDetail.FindField("ItemCode").AsString = "SERVICE CHARGE"
                                oARCNDetail.FindField("UOM").AsString = "UNIT"

                                If bIsServiceChargeCompoundTax Then
                                    oARCNDetail.FindField("TaxInclusive").value = 1
                                    oARCNDetail.FindField("UnitPrice").AsFloat = CDec(drData("AmountServiceChargeWithGSTAmount"))
                                    oARCNDetail.FindField("Disc").AsString = String.Empty

                                    oARCNDetail.FindField("TaxAmt").AsFloat = CDec(drData("AmountServiceChargeGSTAmount")) * -1D
                                    oARCNDetail.FindField("Amount").AsFloat = CDec(drData("AmountServiceChargeWithGSTAmount")) * -1D
                                Else
                                    oARCNDetail.FindField("TaxInclusive").value = 0
                                    oARCNDetail.FindField("UnitPrice").AsFloat = CDec(drData("AmountServiceChargeWithoutGSTAmount"))
                                    oARCNDetail.FindField("Disc").AsString = String.Empty

                                    oARCNDetail.FindField("TaxAmt").AsFloat = CDec(drData("AmountServiceChargeGSTAmount")) * -1D
                                    oARCNDetail.FindField("Amount").AsFloat = CDec(drData("AmountServiceChargeWithoutGSTAmount")) * -1D
                                End If

                                oARCNDetail.FindField("Project").AsString = strAcLocationID
                                oARCNDetail.FindField("Location").AsString = strAcLocationID

                                oARCNDetail.Post
                            End If

                            ' The cent rounding line on a credit note negates Amount but not
                            ' UnitPrice, so a stored -0.02 gives a UnitPrice of -0.02 and an
                            ' Amount of 0.02.
                            If fAmountCentBalance <> 0D Then
                                oARCNDetail.Append

                                oARCNDetail.FindField("DtlKey").value = -1
                                oARCNDetail.FindField("DocKey").value = -1
                                oARCNDetail.FindField("Seq").value = 2100
                                oARCNDetail.FindField("Description").AsString = "ROUND CENT"
                                oARCNDetail.FindField("Qty").AsFloat = 1
                                oARCNDetail.FindField("Tax").AsString = String.Empty
                                oARCNDetail.FindField("TaxRate").AsString = String.Empty
                                oARCNDetail.FindField("ItemCode").AsString = "ROUND CENT"
                                oARCNDetail.FindField("UOM").AsString = "UNIT"

                                oARCNDetail.FindField("TaxInclusive").value = 0
                                oARCNDetail.FindField("UnitPrice").AsFloat = CDec(drData("AmountCentBalance"))
                                oARCNDetail.FindField("Disc").AsString = String.Empty

                                oARCNDetail.FindField("TaxAmt").AsFloat = 0
                                oARCNDetail.FindField("Amount").AsFloat = CDec(drData("AmountCentBalance")) * -1D

                                oARCNDetail.FindField("Project").AsString = strAcLocationID
                                oARCNDetail.FindField("Location").AsString = strAcLocationID

                                oARCNDetail.Post
                            End If

                            ' On the credit note the bill discount keeps the stored value as both
                            ' UnitPrice and Amount.
                            If fAmountCustDiscount <> 0D Then
                                oARCNDetail.Append

                                oARCNDetail.FindField("DtlKey").value = -1
                                oARCNDetail.FindField("DocKey").value = -1
                                oARCNDetail.FindField("Seq").value = 2150
                                oARCNDetail.FindField("Description").AsString = "BILL DISCOUNT"
                                oARCNDetail.FindField("Qty").AsFloat = 1
                                oARCNDetail.FindField("Tax").AsString = String.Empty
                                oARCNDetail.FindField("TaxRate").AsString = String.Empty
                                oARCNDetail.FindField("ItemCode").AsString = "BILL DISCOUNT"
                                oARCNDetail.FindField("UOM").AsString = "UNIT"

                                oARCNDetail.FindField("TaxInclusive").value = 0
                                oARCNDetail.FindField("UnitPrice").AsFloat = CDec(drData("AmountDiscount"))
                                oARCNDetail.FindField("Disc").AsString = String.Empty

                                oARCNDetail.FindField("TaxAmt").AsFloat = 0
                                ' Amount is AmountDiscount as stored, the sign flip of the
                                ' cash-sale discount line.
                                oARCNDetail.FindField("Amount").AsFloat = CDec(drData("AmountDiscount"))

                                oARCNDetail.FindField("Project").AsString = strAcLocationID
                                oARCNDetail.FindField("Location").AsString = strAcLocationID

                                oARCNDetail.Post
                            End If

                            ' The other balance is negated in Amount only; a stored -3.00 gives a
                            ' UnitPrice of -3.00 and an Amount of 3.00.
                            If fAmountOtherBalance <> 0D Then
                                oARCNDetail.Append

                                oARCNDetail.FindField("DtlKey").value = -1
                                oARCNDetail.FindField("DocKey").value = -1
                                oARCNDetail.FindField("Seq").value = 2200
                                oARCNDetail.FindField("Description").AsString = "SALES VOUCHER EXCEED VALUE"
                                oARCNDetail.FindField("Qty").AsFloat = 1
                                oARCNDetail.FindField("Tax").AsString = String.Empty
                                oARCNDetail.FindField("TaxRate").AsString = String.Empty
                                oARCNDetail.FindField("ItemCode").AsString = "OTHER BALANCE"
                                oARCNDetail.FindField("UOM").AsString = "UNIT"

                                oARCNDetail.FindField("TaxInclusive").value = 0
                                oARCNDetail.FindField("UnitPrice").AsFloat = CDec(drData("AmountOtherBalance"))
                                oARCNDetail.FindField("Disc").AsString = String.Empty

                                oARCNDetail.FindField("TaxAmt").AsFloat = 0
                                oARCNDetail.FindField("Amount").AsFloat = CDec(drData("AmountOtherBalance")) * -1D

                                oARCNDetail.FindField("Project").AsString = strAcLocationID
                                oARCNDetail.FindField("Location").AsString = strAcLocationID

                                oARCNDetail.Post
                            End If

                            ' All credit-note header and detail changes are saved in one call,
                            ' then the object is closed before any refund is created.
                            oARCN.Save
                            oARCN.close

                            '---------------------
                            'Create AR_CF
                            '---------------------
                            Dim iPaymentCount As Integer = 1
                            ' Refunds follow the same numbering as receipts. Only positive
                            ' non-cash payment rows produce one, and the counter still advances
                            ' for skipped rows.
                            For Each drCSM As DataRow In dtCSM.Select("PaymentType <> 'CASH'", "ItemNo")
                                Dim fAmount As Decimal = CDec(drCSM("Amount"))
                                Dim strAccountNo As String = drCSM("AccountPayment").ToString

                                If fAmount > 0D Then
                                    DoCreate_AR_CF(strDocumentNo, iPaymentCount, strAcCustomerID, dDocumentDate, strAccountNo, fAmount, strAcLocationID)
                                End If

                                iPaymentCount += 1
                            Next drCSM

                            '"CASH" Payment
                            Dim fAmountCash As Decimal = CDec(drData("AmountCash"))
                            Dim fAmountChange As Decimal = CDec(drData("AmountChange"))
                            Dim fAmountCashActual As Decimal = fAmountCash - fAmountChange

                            ' A cash refund is made only when cash actually kept is negative. For
                            ' example, 0.00 tendered with 20.00 change gives -20.00, and a refund
                            ' of 20.00 is posted to the cash-collection account.
                            If (fAmountCashActual * -1D) > 0D Then
                                DoCreate_AR_CF(strDocumentNo, iPaymentCount, strAcCustomerID, dDocumentDate, strAccountNoSalesCashCollect, (fAmountCashActual * -1D), strAcLocationID)
                            End If
                        End If
                    End If

                    ' Records this document as uploaded for the project, with SyncBy as the user.
                    ' This also runs when an existing accounting document was left untouched
                    ' above.
                    Using sqlCmd As New SqlClient.SqlCommand("pfSyncSQLAccAcSQLAccUploadCashSalesAddNewUpdateExists", sqlConn)
                        sqlCmd.CommandType = CommandType.StoredProcedure
                        sqlCmd.CommandTimeout = 600

                        With sqlCmd.Parameters
                            .AddWithValue("DocumentNo", strDocumentNo)
                            .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                            .AddWithValue("AcUserID", SyncBy)
                        End With

                        sqlCmd.ExecuteNonQuery()
                    End Using

                Catch ex As Exception
                    ' The failure is logged with the document number, and the loop continues with
                    ' the next document.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(String.Format("Failed to upload document: {0}", drData("DocumentNo").ToString))
                    SyncErrorLog.AppendLine(ex.Message)

                    ' Removes the upload row for this document and project, so a failed document
                    ' does not stay recorded as uploaded. If this delete itself throws, the
                    ' exception leaves the loop and reaches the outer catch, and no further
                    ' documents are processed.
                    Using sqlCmd As New SqlClient.SqlCommand("DELETE AcSQLAccUploadCashSales WHERE DocumentNo = @DocumentNo AND AcSQLAccProjectMID = @AcSQLAccProjectMID", sqlConn)
                        sqlCmd.CommandType = CommandType.Text
                        sqlCmd.CommandTimeout = 600

                        With sqlCmd.Parameters
                            .AddWithValue("DocumentNo", drData("DocumentNo").ToString)
                            .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                        End With

                        sqlCmd.ExecuteNonQuery()
                    End Using
                End Try
            Next drData

        Catch ex As Exception
            ' Reached only for failures outside the per-document Try, such as reopening the
            ' connection or a failure in the per-document catch. It ends the run with the failure
            ' logged.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closes the shared connection whether the loop finished or stopped early.
            sqlConn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Clears everything a previous run could have posted for this number. Each payment kind is
    ''' removed before the document it was created for, reversing the order used when creating them.
    ''' Payments are found by number prefix and documents by exact number.
    ''' </summary>
    Private Sub DoDeleteTransactionByDocumentNo(strDocumentNo As String)
        DoDelete_AR_PM(strDocumentNo)
        DoDelete_SL_CS(strDocumentNo)

        DoDelete_AR_CF(strDocumentNo)
        DoDelete_SL_CN(strDocumentNo)
    End Sub

    ''' <summary>
    ''' Finds every receipt whose number starts with the document number followed by two
    ''' underscores, then deletes each one by its DocKey.
    ''' </summary>
    Private Sub DoDelete_AR_PM(strDocumentNo As String)
        Dim dtDocKey As DataTable = Nothing
        Dim dtDocKey_strErrorMsg As String = String.Empty
        ' Matches the payment numbers built in DoCreate_AR_PM, such as "CS001__1". Quotes are
        ' doubled and LIKE wildcards escaped so the number stays a literal inside the SQL text.
        Dim dtDocKey_strSQL As String = String.Format("SELECT DocKey FROM AR_PM WHERE DocNo Like '{0}\_\_%' ESCAPE '\' ORDER BY DocNo", strDocumentNo.Replace("'", "''").Replace("\", "\\").Replace("_", "\_").Replace("%", "\%"))

        ' The lookup runs through MySQLAccountingManager rather than the local SQL Server
        ' connection.
        dtDocKey = MySQLAccountingManager.DoQueryToDatatable(dtDocKey_strSQL, dtDocKey_strErrorMsg)

        '-----------------------------
        'Delete AR_PM from DocKey
        '-----------------------------
        For Each drDocKey As DataRow In dtDocKey.Rows
            ' A business object is fetched for each key; setting the DocKey parameter before Open
            ' selects which receipt Delete removes. Close follows each deletion before the next
            ' key.
            Dim oStockTrans = MyComServer.BizObjects.Find("AR_PM")

            oStockTrans.Params.Find("DocKey").Value = drDocKey("DocKey").ToString
            oStockTrans.Open
            oStockTrans.Delete
            oStockTrans.Close
        Next drDocKey
    End Sub

    ''' <summary>
    ''' Mirrors DoDelete_AR_PM for refunds. With "CS001", refunds "CS001__1" and "CS001__2" match,
    ''' while "CS0010__1" does not, because the two escaped underscores must follow the number
    ''' directly.
    ''' </summary>
    Private Sub DoDelete_AR_CF(strDocumentNo As String)
        Dim dtDocKey As DataTable = Nothing
        Dim dtDocKey_strErrorMsg As String = String.Empty
        Dim dtDocKey_strSQL As String = String.Format("SELECT DocKey FROM AR_CF WHERE DocNo Like '{0}\_\_%' ESCAPE '\' ORDER BY DocNo", strDocumentNo.Replace("'", "''").Replace("\", "\\").Replace("_", "\_").Replace("%", "\%"))

        dtDocKey = MySQLAccountingManager.DoQueryToDatatable(dtDocKey_strSQL, dtDocKey_strErrorMsg)

        '-----------------------------
        'Delete AR_CF from DocKey
        '-----------------------------
        For Each drDocKey As DataRow In dtDocKey.Rows
            Dim oStockTrans = MyComServer.BizObjects.Find("AR_CF")

            oStockTrans.Params.Find("DocKey").Value = drDocKey("DocKey").ToString
            oStockTrans.Open
            oStockTrans.Delete
            oStockTrans.Close
        Next drDocKey
    End Sub

    ''' <summary>
    ''' Deletes cash sales whose number equals the document number exactly. Every matching DocKey
    ''' returned is removed, one business object per key.
    ''' </summary>
    Private Sub DoDelete_SL_CS(strDocumentNo As String)
        Dim dtDocKey As DataTable = Nothing
        Dim dtDocKey_strErrorMsg As String = String.Empty

        ' Unlike the payment lookups, this query text is not built by string formatting. The
        ' document number is given to the command with SetParameter, and the text comes from
        ' GenerateScript(False).
        Dim cmd As New SymeTra("SELECT DocKey FROM SL_CS WHERE DocNo = @DocumentNo#s")
        cmd.SetParameter("DocumentNo", strDocumentNo, True)

        dtDocKey = MySQLAccountingManager.DoQueryToDatatable(cmd.GenerateScript(False), dtDocKey_strErrorMsg)

        '-----------------------------
        'Delete SL_CS from DocKey
        '-----------------------------
        For Each drDocKey As DataRow In dtDocKey.Rows
            Dim oStockTrans = MyComServer.BizObjects.Find("SL_CS")

            oStockTrans.Params.Find("DocKey").Value = drDocKey("DocKey").ToString
            oStockTrans.Open
            oStockTrans.Delete
            oStockTrans.Close
        Next drDocKey
    End Sub

    ''' <summary>
    ''' Same as DoDelete_SL_CS, applied to credit notes with the exact document number.
    ''' </summary>
    Private Sub DoDelete_SL_CN(strDocumentNo As String)
        Dim dtDocKey As DataTable = Nothing
        Dim dtDocKey_strErrorMsg As String = String.Empty

        Dim cmd As New SymeTra("SELECT DocKey FROM SL_CN WHERE DocNo = @DocumentNo#s")
        cmd.SetParameter("DocumentNo", strDocumentNo, True)

        dtDocKey = MySQLAccountingManager.DoQueryToDatatable(cmd.GenerateScript(False), dtDocKey_strErrorMsg)

        '-----------------------------
        'Delete SL_CN from DocKey
        '-----------------------------
        For Each drDocKey As DataRow In dtDocKey.Rows
            Dim oStockTrans = MyComServer.BizObjects.Find("SL_CN")

            oStockTrans.Params.Find("DocKey").Value = drDocKey("DocKey").ToString
            oStockTrans.Open
            oStockTrans.Delete
            oStockTrans.Close
        Next drDocKey
    End Sub

    ''' <summary>
    ''' Creates and saves one receipt for a cash sale. Its number joins the sale number and the
    ''' payment position, which is the pattern DoDelete_AR_PM searches for on the next sync.
    ''' </summary>
    Private Sub DoCreate_AR_PM(strDocumentNo As String, iPaymentCount As Integer, strAcCustomerID As String, dDocumentDate As Date, strAccountNo As String, fAmount As Decimal, strAcLocationID As String)
        Dim oARPM, oARPMMain, oARPMKnockOff As Object

        oARPM = MyComServer.BizObjects.Find("AR_PM")
        oARPMMain = oARPM.DataSets.Find("MainDataSet")
        oARPMKnockOff = oARPM.DataSets.Find("cdsKnockOff")

        oARPM.[New]()

        oARPMMain.FindField("DOCKEY").Value = -1
        ' For example, document "CS001" with count 2 gives "CS001__2".
        oARPMMain.FindField("DocNo").AsString = String.Format("{0}__{1}", strDocumentNo, iPaymentCount.ToString)
        oARPMMain.FindField("CODE").AsString = strAcCustomerID
        oARPMMain.FindField("DocDate").Value = dDocumentDate
        oARPMMain.FindField("PostDate").Value = dDocumentDate
        oARPMMain.FindField("Description").AsString = String.Format("Payment for {0}", strDocumentNo)
        oARPMMain.FindField("PaymentMethod").AsString = strAccountNo
        oARPMMain.FindField("ChequeNumber").AsString = ""
        oARPMMain.FindField("BankCharge").AsFloat = 0
        ' The amount is the positive payment value passed in by DoSyncData; zero and negative
        ' amounts never reach this method.
        oARPMMain.FindField("DocAmt").AsFloat = fAmount
        oARPMMain.FindField("Cancelled").AsString = "F"

        ' The location fills both the receipt's Project and its PaymentProject.
        oARPMMain.FindField("Project").AsString = strAcLocationID
        oARPMMain.FindField("PaymentProject").AsString = strAcLocationID

        'Do Knockoff "useless" but required
        Dim oLocateValues(2) As Object
        ' The knock-off row is looked up by document type "IV" and the sale number together.
        oLocateValues(0) = "IV"
        oLocateValues(1) = strDocumentNo
        ' Only when a matching row exists is it marked knocked off for the full receipt amount. If
        ' none is found, the receipt is still saved, without a knock-off.
        If oARPMKnockOff.Locate("DocType;DocNo", oLocateValues, False, False) Then
            oARPMKnockOff.Edit
            oARPMKnockOff.FindField("KOAmt").AsFloat = fAmount
            oARPMKnockOff.FindField("KnockOff").AsString = "T"
            oARPMKnockOff.Post
        End If

        ' Saves the receipt and closes the object before DoSyncData creates the next one.
        oARPM.Save
        oARPM.Close
    End Sub

    ''' <summary>
    ''' Mirrors DoCreate_AR_PM for refunds against a credit note. The refund number uses the same
    ''' "document__n" pattern that DoDelete_AR_CF matches.
    ''' </summary>
    Private Sub DoCreate_AR_CF(strDocumentNo As String, iPaymentCount As Integer, strAcCustomerID As String, dDocumentDate As Date, strAccountNo As String, fAmount As Decimal, strAcLocationID As String)
        Dim oARCF, oARCFMain, oARCFKnockOff As Object

        oARCF = MyComServer.BizObjects.Find("AR_CF")
        oARCFMain = oARCF.DataSets.Find("MainDataSet")
        oARCFKnockOff = oARCF.DataSets.Find("cdsKnockOff")

        oARCF.[New]()

        oARCFMain.FindField("DOCKEY").Value = -1
        oARCFMain.FindField("DocNo").AsString = String.Format("{0}__{1}", strDocumentNo, iPaymentCount.ToString)
        oARCFMain.FindField("CODE").AsString = strAcCustomerID
        oARCFMain.FindField("DocDate").Value = dDocumentDate
        oARCFMain.FindField("PostDate").Value = dDocumentDate
        oARCFMain.FindField("Description").AsString = String.Format("Payment for {0}", strDocumentNo)
        oARCFMain.FindField("PaymentMethod").AsString = strAccountNo
        oARCFMain.FindField("ChequeNumber").AsString = ""
        oARCFMain.FindField("BankCharge").AsFloat = 0
        oARCFMain.FindField("DocAmt").AsFloat = fAmount
        oARCFMain.FindField("Cancelled").AsString = "F"

        oARCFMain.FindField("Project").AsString = strAcLocationID
        oARCFMain.FindField("PaymentProject").AsString = strAcLocationID

        'Do Knockoff "useless" but required
        Dim oLocateValues(2) As Object
        ' The knock-off row is looked up by type "CN" and the credit-note number. If found, it is
        ' marked for the full refund amount; otherwise the refund is saved without it.
        oLocateValues(0) = "CN"
        oLocateValues(1) = strDocumentNo
        If oARCFKnockOff.Locate("DocType;DocNo", oLocateValues, False, False) Then
            oARCFKnockOff.Edit
            oARCFKnockOff.FindField("KOAmt").AsFloat = fAmount
            oARCFKnockOff.FindField("KnockOff").AsString = "T"
            oARCFKnockOff.Post
        End If

        ' Saves the refund and closes the object before the next refund is created.
        oARCF.Save
        oARCF.Close
    End Sub

End Class

' Uploads cash sales from the local SQL Server database into the accounting system through its COM
' business objects. DoSyncData first loads the header rows through a stored procedure. It then
' handles each document in turn: it loads the lines and payments, removes any earlier upload with
' that number through DoDeleteTransactionByDocumentNo, and rebuilds the document. A non-negative
' final amount becomes a cash sale (SL_CS) with customer payments (AR_PM); a negative one becomes
' a credit note (SL_CN) with refunds (AR_CF). Payment documents are numbered DocumentNo__n, and
' the delete helpers find them by that pattern, so the naming and the patterns must stay in step.
' One SqlConnection serves both phases and is closed after each.
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Web
''' <summary>
''' All accounting-side writes go through the inherited MyComServer, and all local reads and writes
''' go through one SqlConnection opened per DoSyncData run.
''' </summary>
Public Class SQLAccountingTaskRun_Upload_Cash_Sales_Custom_01
    Inherits SQLAccountingTaskBase

    ''' <summary>
    ''' Adds nothing to the base behaviour; the override only forwards the COM server and trigger
    ''' method to SQLAccountingTaskBase.RunProcess.
    ''' </summary>
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The task ID set here is passed as AcSQLAccTaskID to pfSyncSQLAccAcCSMSelect, so changing it
    ''' changes the arguments of the header query in DoSyncData.
    ''' </summary>
    Public Sub New()
        MyBase.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_CASH_SALES_CUSTOM_01
    End Sub

    ''' <summary>
    ''' Runs the base sync first, then works in two phases on the same connection: a header query,
    ''' then a per-document loop. A failure in the header phase marks the sync Failed, but the
    ''' second phase still runs over whatever rows dtStockmain holds.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        '-----------------------------------------------------------------------------------
        ' Sync AcCS and AcCSD
        '-----------------------------------------------------------------------------------

        Dim dtStockmain As New DataTable
        ' Closed in both Finally blocks and opened again at the start of the second phase, so the
        ' same object serves the header query and the per-document work.
        Dim sqlcon As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            sqlcon.Open()
            Using sqldaCSM As New SqlDataAdapter("pfSyncSQLAccAcCSMSelect", sqlcon)
                sqldaCSM.SelectCommand.CommandType = CommandType.StoredProcedure
                ' Every command in this class uses this 600-second timeout.
                sqldaCSM.SelectCommand.CommandTimeout = 600
                With sqldaCSM.SelectCommand.Parameters
                    ' The project and task IDs come from the base class; IsUpdateOnly is always
                    ' 'Y' here, and LastSyncDate comes from GetLastSyncDateByType.
                    .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", AcSQLAccTaskID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With
                sqldaCSM.Fill(dtStockmain)
            End Using
        Catch ex As Exception
            ' A failed header query does not stop the method; the error text goes to SyncErrorLog
            ' and the per-document phase below still runs.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            sqlcon.Close()
        End Try

        Try
            sqlcon.Open()

            SetProgressText("Sync Cash Sales...")
            Dim iCashSalesUploaded As Integer = 0
            ' This count drives both the progress bar maximum and the '[n / total]' text. With
            ' zero rows the maximum is 0 and the loop body never runs.
            Dim iCashSalesToBeUploaded As Integer = dtStockmain.Rows.Count
            pbarMaster.Properties.Maximum = iCashSalesToBeUploaded
            pbarMaster.Position = 0
            For Each drCashSales As DataRow In dtStockmain.Rows
                iCashSalesUploaded += 1
                Me.SetProgressText(String.Format("Sync Cash Sales [{0} / {1}]...", iCashSalesUploaded.ToString, iCashSalesToBeUploaded.ToString))
                pbarMaster.Position += 1
                ' Pumps pending window messages so the progress text and bar repaint while this
                ' long loop keeps the thread busy.
                Application.DoEvents()

                ' Everything for one document sits in this Try, so a bad row is logged and skipped
                ' without ending the loop for the other documents.
                Try
                    Dim strDocumentNo As String = drCashSales("DocumentNo").ToString
                    Dim strAcLocationID As String = drCashSales("AcLocationID").ToString
                    Dim strAcCompanyID As String = drCashSales("AcCompanyID").ToString
                    Dim strAcCustomerID As String = drCashSales("AcCustomerID").ToString
                    ' Customer codes longer than ten characters keep only their last ten: a
                    ' 14-character 'CUST0000012345' becomes '0000012345'. The shortened code is
                    ' used on the sale or credit note and on every payment document.
                    If strAcCustomerID.Length > 10 Then
                        strAcCustomerID = strAcCustomerID.Substring(strAcCustomerID.Length - 10)
                    End If
                    Dim strAcCustomerName As String = drCashSales("AcCustomerName").ToString
                    Dim strAcSalesmanID As String = drCashSales("AcSalesmanID").ToString
                    ' Convert.ToDateTime and Convert.ToDecimal throw on a DBNull column, so a
                    ' header with a null date or amount fails this document and lands in the Catch
                    ' below.
                    Dim dDocumentDate As DateTime = Convert.ToDateTime(drCashSales("DocumentDate"))
                    Dim strDocumentRemark As String = drCashSales("DocumentRemark").ToString
                    Dim fAmountFinal As Decimal = Convert.ToDecimal(drCashSales("AmountFinal"))

                    'SHIP TO
                    Dim strShipToAttention As String = drCashSales("ShipToAttention").ToString
                    Dim strShipToAddress1 As String = drCashSales("ShipToAddress1").ToString
                    Dim strShipToAddress2 As String = drCashSales("ShipToAddress2").ToString
                    Dim strShipToAddress3 As String = drCashSales("ShipToAddress3").ToString
                    Dim strShipToAddress4 As String = drCashSales("ShipToAddress4").ToString
                    Dim strShipToPhone1 As String = drCashSales("ShipToPhone1").ToString
                    Dim strShipToFax As String = drCashSales("ShipToFax").ToString

                    'ROUND CENT
                    Dim fAmountCentBalance As Decimal = Convert.ToDecimal(drCashSales("AmountCentBalance"))

                    'DISCOUNT (FOR SUM OF TRANSACTION)
                    Dim fAmountDiscount As Decimal = Convert.ToDecimal(drCashSales("AmountDiscount"))

                    'SERVICE CHARGE
                    Dim blnIsServiceChargeCompoundTax As Boolean = drCashSales("IsServiceChargeCompoundTax").ToString.Equals("Y")
                    ' Only AmountServiceChargeWithGSTAmount decides whether a service-charge line
                    ' is added. The amounts written on that line are read again from drCashSales
                    ' when the line is built.
                    Dim fAmountServiceChargeWithGSTAmount As Decimal = Convert.ToDecimal(drCashSales("AmountServiceChargeWithGSTAmount"))
                    Dim fAmountServiceChargeWithoutGSTAmount As Decimal = Convert.ToDecimal(drCashSales("AmountServiceChargeWithoutGSTAmount"))
                    Dim strAcTaxIDServiceCharge As String = drCashSales("AcTaxIDServiceCharge").ToString
                    Dim fAcTaxIDServiceCharge_TaxPercent As Decimal = Convert.ToDecimal(drCashSales("AcTaxIDServiceCharge_TaxPercent"))

                    'OTHER BALANCE
                    Dim fAmountOtherBalance As Decimal = Convert.ToDecimal(drCashSales("AmountOtherBalance"))

                    ' This account number becomes the payment method of the single cash payment
                    ' document created after the non-cash payments.
                    Dim strAccountNoSalesCashCollect As String = drCashSales("AccountNoSalesCashCollect").ToString

                    ' The sign of AmountFinal alone picks the document type: 120.00 gives a cash
                    ' sale, -25.50 gives a credit note, and exactly 0 still counts as a cash sale.
                    Dim strTransactionType As String = "CASH SALES"
                    If fAmountFinal < 0 Then
                        strTransactionType = "CREDIT NOTE"
                    End If

                    Me.SetProgressText(String.Format("Sync Cash Sales: {0} [{1} / {2}]...", strDocumentNo, iCashSalesUploaded.ToString, iCashSalesToBeUploaded.ToString))
                    Application.DoEvents()

                    Dim dtCSD As New DataTable
                    Dim dtCSMPayment As New DataTable
                    ' Lines are ordered by ItemNo, so detail rows are appended in the same order
                    ' as the Seq values they receive.
                    Using sqlda As New SqlDataAdapter("SELECT * FROM AcCSD WHERE Documentno = @DocumentNo ORDER BY ItemNo", sqlcon)
                        sqlda.SelectCommand.CommandType = CommandType.Text
                        sqlda.SelectCommand.CommandTimeout = 600
                        sqlda.SelectCommand.Parameters.AddWithValue("DocumentNo", strDocumentNo)
                        sqlda.Fill(dtCSD)
                    End Using

                    ' The inner joins to AcPayment and AcCompanyDefAccPayment drop any payment
                    ' whose code has no account mapping for this company, so no payment document
                    ' is created for it. The joined PaymentType and AccountPayment columns feed
                    ' the CASH filter and the payment method further down.
                    Using sqlda As New SqlDataAdapter("SELECT p.PaymentType, m.AccountPayment, a.* FROM AcCSMPayment a JOIN AcPayment p ON p.AcPaymentCode = a.AcPaymentCode JOIN AcCompanyDefAccPayment m ON m.AcPaymentCode = p.AcPaymentCode WHERE a.DocumentNo = @DocumentNo AND m.AcCompanyID = @AcCompanyID ORDER BY a.ItemNo", sqlcon)
                        sqlda.SelectCommand.CommandType = CommandType.Text
                        sqlda.SelectCommand.CommandTimeout = 600
                        With sqlda.SelectCommand.Parameters
                            .AddWithValue("DocumentNo", strDocumentNo)
                            .AddWithValue("AcCompanyID", strAcCompanyID)
                        End With
                        sqlda.Fill(dtCSMPayment)
                    End Using

                    ' Any earlier upload of this number is removed before rebuilding, whichever
                    ' type it was. A document that was a cash sale last run and is a credit note
                    ' now therefore does not leave both behind. This runs before the existence
                    ' checks below, which then normally find nothing.
                    DoDeleteTransactionByDocumentNo(strDocumentNo)

                    If strTransactionType = "CASH SALES" Then

                        ' MainDataSet holds the header fields and cdsDocDetail the lines of the
                        ' cash-sale business object; both are filled before a single Save.
                        Dim objBizObjects As Object = MyComServer.BizObjects.Find("SL_CS")
                        Dim objMaster As Object = objBizObjects.DataSets.Find("MainDataSet")
                        Dim objDetail As Object = objBizObjects.DataSets.Find("cdsDocDetail")

                        ' FindKeyByRef returns DBNull when no cash sale carries this DocNo, and
                        ' only then is the document built. If one still exists after the delete
                        ' step, the whole block, payments included, is skipped, yet the upload is
                        ' still recorded below.
                        If IsDBNull(objBizObjects.FindKeyByRef("DocNo", strDocumentNo)) Then
                            objBizObjects.[New]
                            ' Every detail line appended below also gets DocKey -1 and DtlKey -1,
                            ' matching the -1 written on this new header.
                            objMaster.FindField("DocKey").value = -1
                            objMaster.FindField("DocNo").AsString = strDocumentNo
                            objMaster.FindField("DocDate").value = dDocumentDate
                            objMaster.FindField("PostDate").value = dDocumentDate
                            objMaster.FindField("Code").AsString = strAcCustomerID
                            objMaster.FindField("CompanyName").AsString = strAcCustomerName
                            objMaster.FindField("ATTENTION").AsString = strShipToAttention
                            objMaster.FindField("Address1").AsString = strShipToAddress1
                            objMaster.FindField("Address2").AsString = strShipToAddress2
                            objMaster.FindField("Address3").AsString = strShipToAddress3
                            objMaster.FindField("Address4").AsString = strShipToAddress4
                            objMaster.FindField("Phone1").AsString = strShipToPhone1
                            objMaster.FindField("Fax1").AsString = strShipToFax
                            objMaster.FindField("Description").AsString = strDocumentRemark
                            objMaster.FindField("Project").AsString = strAcLocationID
                            objMaster.FindField("Agent").AsString = strAcSalesmanID
                            ' A fixed reference text goes into DOCREF1 on every cash sale and
                            ' credit note this task creates.
                            objMaster.FindField("DOCREF1").AsString = "Smart-Acc DynaMod"

                            ' Each AcCSD row becomes one detail line that is Appended, filled and
                            ' Posted in turn. Seq copies ItemNo so the line order matches the
                            ' source.
                            For Each drCSD As DataRow In dtCSD.Rows
                                Dim blnItemIsGSTInclusive As Boolean = drCSD("ItemIsGSTInclusive").ToString.Equals("Y")
                                objDetail.Append
                                objDetail.FindField("DtlKey").value = -1
                                objDetail.FindField("DocKey").value = -1
                                objDetail.FindField("Seq").value = Convert.ToInt32(drCSD("ItemNo"))
                                objDetail.FindField("ItemCode").AsString = drCSD("AcStockID").ToString
                                objDetail.FindField("Description").AsString = drCSD("ItemNotes").ToString
                                objDetail.FindField("UOM").AsString = drCSD("AcStockUOMID").ToString
                                ' Quantity is copied as is for cash sales; the credit-note loop
                                ' negates it.
                                objDetail.FindField("Qty").AsFloat = Convert.ToDecimal(drCSD("ItemQuantity"))

                                Dim fItemDiscountAmountWithGST As Decimal = Convert.ToDecimal(drCSD("ItemDiscountAmountWithGST"))
                                Dim fItemDiscountAmountWithoutGST As Decimal = Convert.ToDecimal(drCSD("ItemDiscountAmountWithoutGST"))

                                ' 'Y' in ItemIsGSTInclusive writes the with-GST price and total
                                ' with TaxInclusive 1. Any other value, including empty or null,
                                ' writes the without-GST figures with TaxInclusive 0. TaxAmt is
                                ' ItemGSTAmount in both cases.
                                If blnItemIsGSTInclusive = True Then
                                    objDetail.FindField("TaxInclusive").value = 1
                                    objDetail.FindField("UnitPrice").AsFloat = Convert.ToDecimal(drCSD("ItemPriceWithGST"))
                                    ' Disc receives the discount as text, or an empty string when
                                    ' the discount is zero, so lines without a discount carry no
                                    ' discount entry.
                                    If fItemDiscountAmountWithGST <> 0 Then
                                        objDetail.FindField("Disc").AsString = drCSD("ItemDiscountAmountWithGST").ToString
                                    Else
                                        objDetail.FindField("Disc").AsString = String.Empty
                                    End If
                                    objDetail.FindField("TaxAmt").AsFloat = Convert.ToDecimal(drCSD("ItemGSTAmount"))
                                    objDetail.FindField("Amount").AsFloat = Convert.ToDecimal(drCSD("ItemTotalWithGST"))
                                Else
                                    objDetail.FindField("TaxInclusive").value = 0
                                    objDetail.FindField("UnitPrice").AsFloat = Convert.ToDecimal(drCSD("ItemPriceWithoutGST"))
                                    If fItemDiscountAmountWithoutGST <> 0 Then
                                        objDetail.FindField("Disc").AsString = drCSD("ItemDiscountAmountWithoutGST").ToString
                                    Else
                                        objDetail.FindField("Disc").AsString = String.Empty
                                    End If
                                    objDetail.FindField("TaxAmt").AsFloat = Convert.ToDecimal(drCSD("ItemGSTAmount"))
                                    objDetail.FindField("Amount").AsFloat = Convert.ToDecimal(drCSD("ItemTotalWithoutGST"))
                                End If

                                objDetail.FindField("Project").AsString = strAcLocationID
                                objDetail.FindField("Location").AsString = strAcLocationID
                                objDetail.Post
                            Next

                            'SERVICE CHARGE
                            If fAmountServiceChargeWithGSTAmount <> 0 Then
                                ' This block runs only when the with-GST service charge is
                                ' nonzero. Seq 2000 is followed by the fixed numbers for round
                                ' cent (2100), bill discount (2150) and other balance (2200).
                                ' These keep the extra lines in a fixed order among themselves and
                                ' after item lines numbered below 2000.
                                objDetail.Append
                                objDetail.FindField("DtlKey").value = -1
                                objDetail.FindField("DocKey").value = -1
                                objDetail.FindField("Seq").value = 2000
                                objDetail.FindField("Description").AsString = "SERVICE CHARGE"
                                objDetail.FindField("Qty").AsFloat = 1
                                objDetail.FindField("ItemCode").AsString = "SERVICE CHARGE"
                                objDetail.FindField("UOM").AsString = "UNIT"
                                ' A compound-tax service charge is written tax-inclusive at the
                                ' with-GST amount; otherwise the without-GST amount is used.
                                ' AmountServiceChargeGSTAmount is read straight from the row, and
                                ' a null there throws into the per-document Catch.
                                If blnIsServiceChargeCompoundTax = True Then
                                    objDetail.FindField("TaxInclusive").value = 1
                                    objDetail.FindField("UnitPrice").AsFloat = Convert.ToDecimal(drCashSales("AmountServiceChargeWithGSTAmount"))
                                    objDetail.FindField("Disc").AsString = String.Empty
                                    objDetail.FindField("TaxAmt").AsFloat = Convert.ToDecimal(drCashSales("AmountServiceChargeGSTAmount"))
                                    objDetail.FindField("Amount").AsFloat = Convert.ToDecimal(drCashSales("AmountServiceChargeWithGSTAmount"))
                                Else
                                    objDetail.FindField("TaxInclusive").value = 0
                                    objDetail.FindField("UnitPrice").AsFloat = Convert.ToDecimal(drCashSales("AmountServiceChargeWithoutGSTAmount"))
                                    objDetail.FindField("Disc").AsString = String.Empty
                                    objDetail.FindField("TaxAmt").AsFloat = Convert.ToDecimal(drCashSales("AmountServiceChargeGSTAmount"))
                                    objDetail.FindField("Amount").AsFloat = Convert.ToDecimal(drCashSales("AmountServiceChargeWithoutGSTAmount"))
                                End If
                                objDetail.FindField("Project").AsString = strAcLocationID
                                objDetail.FindField("Location").AsString = strAcLocationID
                                objDetail.Post
                            End If

                            'ROUND CENT
                            If fAmountCentBalance <> 0 Then
                                ' Rounding line: the cent balance is both unit price and amount,
                                ' with no tax, so a balance of 0.02 adds 0.02 and -0.03 subtracts
                                ' 0.03.
                                objDetail.Append
                                objDetail.FindField("DtlKey").value = -1
                                objDetail.FindField("DocKey").value = -1
                                objDetail.FindField("Seq").value = 2100
                                objDetail.FindField("Description").AsString = "ROUND CENT"
                                objDetail.FindField("Qty").AsFloat = 1
                                objDetail.FindField("ItemCode").AsString = "ROUND CENT"
                                objDetail.FindField("UOM").AsString = "UNIT"
                                objDetail.FindField("TaxInclusive").value = 0
                                objDetail.FindField("UnitPrice").AsFloat = fAmountCentBalance
                                objDetail.FindField("Disc").AsString = String.Empty
                                objDetail.FindField("TaxAmt").AsFloat = 0
                                objDetail.FindField("Amount").AsFloat = fAmountCentBalance
                                objDetail.FindField("Project").AsString = strAcLocationID
                                objDetail.FindField("Location").AsString = strAcLocationID
                                objDetail.Post
                            End If

                            'BILL DISCOUNT
                            If fAmountDiscount <> 0 Then
                                ' The bill discount is entered as a positive unit price with a
                                ' negated amount. An AmountDiscount of 5.00 gives UnitPrice 5.00
                                ' and Amount -5.00, reducing the sale total.
                                objDetail.Append
                                objDetail.FindField("DtlKey").value = -1
                                objDetail.FindField("DocKey").value = -1
                                objDetail.FindField("Seq").value = 2150
                                objDetail.FindField("Description").AsString = "BILL DISCOUNT"
                                objDetail.FindField("Qty").AsFloat = 1
                                objDetail.FindField("ItemCode").AsString = "BILL DISCOUNT"
                                objDetail.FindField("UOM").AsString = "UNIT"
                                objDetail.FindField("TaxInclusive").value = 0
                                objDetail.FindField("UnitPrice").AsFloat = fAmountDiscount
                                objDetail.FindField("Disc").AsString = String.Empty
                                objDetail.FindField("TaxAmt").AsFloat = 0
                                objDetail.FindField("Amount").AsFloat = -fAmountDiscount
                                objDetail.FindField("Project").AsString = strAcLocationID
                                objDetail.FindField("Location").AsString = strAcLocationID
                                objDetail.Post
                            End If

                            'OTHER BALANCE
                            If fAmountOtherBalance <> 0 Then
                                ' AmountOtherBalance is written under item code OTHER BALANCE with
                                ' its own sign as both price and amount, and without tax.
                                objDetail.Append
                                objDetail.FindField("DtlKey").value = -1
                                objDetail.FindField("DocKey").value = -1
                                objDetail.FindField("Seq").value = 2200
                                objDetail.FindField("Description").AsString = "SALES VOUCHER EXCEED VALUE"
                                objDetail.FindField("Qty").AsFloat = 1
                                objDetail.FindField("ItemCode").AsString = "OTHER BALANCE"
                                objDetail.FindField("UOM").AsString = "UNIT"
                                objDetail.FindField("TaxInclusive").value = 0
                                objDetail.FindField("UnitPrice").AsFloat = fAmountOtherBalance
                                objDetail.FindField("Disc").AsString = String.Empty
                                objDetail.FindField("TaxAmt").AsFloat = 0
                                objDetail.FindField("Amount").AsFloat = fAmountOtherBalance
                                objDetail.FindField("Project").AsString = strAcLocationID
                                objDetail.FindField("Location").AsString = strAcLocationID
                                objDetail.Post
                            End If

                            ' Saving here commits the header and all posted lines as one cash
                            ' sale. This must come before the payments, because DoCreate_AR_PM
                            ' searches the knock-off list for this document number.
                            objBizObjects.Save
                            objBizObjects.close

                            ' Payment documents are numbered from 1 in ItemNo order. The counter
                            ' also advances for rows that create nothing, so numbers can have
                            ' gaps, and the cash payment takes the next number. For example, two
                            ' card rows give __1 and __2, and cash gives __3.
                            Dim iPaymentCount As Integer = 1
                            ' CASH-type rows are left out here because all cash is posted once
                            ' below as a single net amount.
                            For Each drCSMPayment As DataRow In dtCSMPayment.Select("PaymentType <> 'CASH'", "ItemNo")
                                Dim fPaymentAmount As Decimal = Convert.ToDecimal(drCSMPayment("Amount"))
                                Dim strPaymentAccountNo As String = drCSMPayment("AccountPayment").ToString
                                Dim strPaymentAcPaymentCode As String = drCSMPayment("AcPaymentCode").ToString
                                ' Only positive amounts become customer payments; zero or negative
                                ' non-cash amounts on a cash sale create no document.
                                If fPaymentAmount > 0 Then
                                    DoCreate_AR_PM(strDocumentNo, iPaymentCount, strAcCustomerID, dDocumentDate, strPaymentAccountNo, fPaymentAmount, strAcLocationID, strPaymentAcPaymentCode)
                                End If
                                iPaymentCount += 1
                            Next

                            Dim fAmountCash As Decimal = Convert.ToDecimal(drCashSales("AmountCash"))
                            Dim fAmountChange As Decimal = Convert.ToDecimal(drCashSales("AmountChange"))
                            ' Cash received minus change given is the cash actually kept.
                            ' AmountCash 50.00 and AmountChange 12.30 give 37.70, posted to
                            ' AccountNoSalesCashCollect with payment code CASH. A result of zero
                            ' or less creates no cash payment.
                            Dim fChangeToReturn As Decimal = fAmountCash - fAmountChange
                            If fChangeToReturn > 0 Then
                                DoCreate_AR_PM(strDocumentNo, iPaymentCount, strAcCustomerID, dDocumentDate, strAccountNoSalesCashCollect, fChangeToReturn, strAcLocationID, "CASH")
                            End If

                        End If
                    ElseIf strTransactionType = "CREDIT NOTE" Then

                        ' Mirrors the cash-sale branch on the credit-note business object. The
                        ' signs of quantities, tax and amounts are reversed, and refunds (AR_CF)
                        ' take the place of payments.
                        Dim objBizObjects As Object = MyComServer.BizObjects.Find("SL_CN")
                        Dim objMaster As Object = objBizObjects.DataSets.Find("MainDataSet")
                        Dim objDetail As Object = objBizObjects.DataSets.Find("cdsDocDetail")

                        If IsDBNull(objBizObjects.FindKeyByRef("DocNo", strDocumentNo)) Then
                            objBizObjects.[New]
                            objMaster.FindField("DocKey").value = -1
                            objMaster.FindField("DocNo").AsString = strDocumentNo
                            objMaster.FindField("DocDate").value = dDocumentDate
                            objMaster.FindField("PostDate").value = dDocumentDate
                            objMaster.FindField("Code").AsString = strAcCustomerID
                            objMaster.FindField("CompanyName").AsString = strAcCustomerName
                            objMaster.FindField("ATTENTION").AsString = strShipToAttention
                            objMaster.FindField("Address1").AsString = strShipToAddress1
                            objMaster.FindField("Address2").AsString = strShipToAddress2
                            objMaster.FindField("Address3").AsString = strShipToAddress3
                            objMaster.FindField("Address4").AsString = strShipToAddress4
                            objMaster.FindField("Phone1").AsString = strShipToPhone1
                            objMaster.FindField("Fax1").AsString = strShipToFax
                            objMaster.FindField("Description").AsString = strDocumentRemark
                            objMaster.FindField("Project").AsString = strAcLocationID
                            objMaster.FindField("Agent").AsString = strAcSalesmanID
                            objMaster.FindField("DOCREF1").AsString = "Smart-Acc DynaMod"

                            For Each drCSD As DataRow In dtCSD.Rows
                                Dim blnItemIsGSTInclusive As Boolean = drCSD("ItemIsGSTInclusive").ToString.Equals("Y")
                                objDetail.Append
                                objDetail.FindField("DtlKey").value = -1
                                objDetail.FindField("DocKey").value = -1
                                objDetail.FindField("Seq").value = Convert.ToInt32(drCSD("ItemNo"))
                                objDetail.FindField("ItemCode").AsString = drCSD("AcStockID").ToString
                                objDetail.FindField("Description").AsString = drCSD("ItemNotes").ToString
                                objDetail.FindField("UOM").AsString = drCSD("AcStockUOMID").ToString
                                ' Quantity, TaxAmt and Amount are negated while UnitPrice keeps
                                ' its sign. An ItemQuantity of -2 at 10.00 with a total of -20.00
                                ' becomes Qty 2, UnitPrice 10.00 and Amount 20.00.
                                objDetail.FindField("Qty").AsFloat = -Convert.ToDecimal(drCSD("ItemQuantity"))

                                Dim fItemDiscountAmountWithGST As Decimal = Convert.ToDecimal(drCSD("ItemDiscountAmountWithGST"))
                                Dim fItemDiscountAmountWithoutGST As Decimal = Convert.ToDecimal(drCSD("ItemDiscountAmountWithoutGST"))

                                If blnItemIsGSTInclusive = True Then
                                    objDetail.FindField("TaxInclusive").value = 1
                                    objDetail.FindField("UnitPrice").AsFloat = Convert.ToDecimal(drCSD("ItemPriceWithGST"))
                                    If fItemDiscountAmountWithGST <> 0 Then
                                        objDetail.FindField("Disc").AsString = drCSD("ItemDiscountAmountWithGST").ToString
                                    Else
                                        objDetail.FindField("Disc").AsString = String.Empty
                                    End If
                                    objDetail.FindField("TaxAmt").AsFloat = -Convert.ToDecimal(drCSD("ItemGSTAmount"))
                                    objDetail.FindField("Amount").AsFloat = -Convert.ToDecimal(drCSD("ItemTotalWithGST"))
                                Else
                                    objDetail.FindField("TaxInclusive").value = 0
                                    objDetail.FindField("UnitPrice").AsFloat = Convert.ToDecimal(drCSD("ItemPriceWithoutGST"))
                                    If fItemDiscountAmountWithoutGST <> 0 Then
                                        objDetail.FindField("Disc").AsString = drCSD("ItemDiscountAmountWithoutGST").ToString
                                    Else
                                        objDetail.FindField("Disc").AsString = String.Empty
                                    End If
                                    objDetail.FindField("TaxAmt").AsFloat = -Convert.ToDecimal(drCSD("ItemGSTAmount"))
                                    objDetail.FindField("Amount").AsFloat = -Convert.ToDecimal(drCSD("ItemTotalWithoutGST"))
                                End If

                                objDetail.FindField("Project").AsString = strAcLocationID
                                objDetail.FindField("Location").AsString = strAcLocationID
                                objDetail.Post
                            Next

                            'SERVICE CHARGE
                            If fAmountServiceChargeWithGSTAmount <> 0 Then
                                objDetail.Append
                                objDetail.FindField("DtlKey").value = -1
                                objDetail.FindField("DocKey").value = -1
                                objDetail.FindField("Seq").value = 2000
                                objDetail.FindField("Description").AsString = "SERVICE CHARGE"
                                objDetail.FindField("Qty").AsFloat = 1
                                objDetail.FindField("ItemCode").AsString = "SERVICE CHARGE"
                                objDetail.FindField("UOM").AsString = "UNIT"
                                If blnIsServiceChargeCompoundTax = True Then
                                    objDetail.FindField("TaxInclusive").value = 1
                                    objDetail.FindField("UnitPrice").AsFloat = Convert.ToDecimal(drCashSales("AmountServiceChargeWithGSTAmount"))
                                    objDetail.FindField("Disc").AsString = String.Empty
                                    ' Qty stays 1 on this line while TaxAmt and Amount are
                                    ' negated; UnitPrice keeps the source sign.
                                    objDetail.FindField("TaxAmt").AsFloat = -Convert.ToDecimal(drCashSales("AmountServiceChargeGSTAmount"))
                                    objDetail.FindField("Amount").AsFloat = -Convert.ToDecimal(drCashSales("AmountServiceChargeWithGSTAmount"))
                                Else
                                    objDetail.FindField("TaxInclusive").value = 0
                                    objDetail.FindField("UnitPrice").AsFloat = Convert.ToDecimal(drCashSales("AmountServiceChargeWithoutGSTAmount"))
                                    objDetail.FindField("Disc").AsString = String.Empty
                                    objDetail.FindField("TaxAmt").AsFloat = -Convert.ToDecimal(drCashSales("AmountServiceChargeGSTAmount"))
                                    objDetail.FindField("Amount").AsFloat = -Convert.ToDecimal(drCashSales("AmountServiceChargeWithoutGSTAmount"))
                                End If
                                objDetail.FindField("Project").AsString = strAcLocationID
                                objDetail.FindField("Location").AsString = strAcLocationID
                                objDetail.Post
                            End If

                            'ROUND CENT
                            If fAmountCentBalance <> 0 Then
                                objDetail.Append
                                objDetail.FindField("DtlKey").value = -1
                                objDetail.FindField("DocKey").value = -1
                                objDetail.FindField("Seq").value = 2100
                                objDetail.FindField("Description").AsString = "ROUND CENT"
                                objDetail.FindField("Qty").AsFloat = 1
                                objDetail.FindField("ItemCode").AsString = "ROUND CENT"
                                objDetail.FindField("UOM").AsString = "UNIT"
                                objDetail.FindField("TaxInclusive").value = 0
                                objDetail.FindField("UnitPrice").AsFloat = fAmountCentBalance
                                objDetail.FindField("Disc").AsString = String.Empty
                                objDetail.FindField("TaxAmt").AsFloat = 0
                                ' Round cent keeps UnitPrice unchanged but negates the amount, so
                                ' a balance of 0.02 becomes Amount -0.02 on the credit note.
                                objDetail.FindField("Amount").AsFloat = -fAmountCentBalance
                                objDetail.FindField("Project").AsString = strAcLocationID
                                objDetail.FindField("Location").AsString = strAcLocationID
                                objDetail.Post
                            End If

                            'BILL DISCOUNT
                            If fAmountDiscount <> 0 Then
                                objDetail.Append
                                objDetail.FindField("DtlKey").value = -1
                                objDetail.FindField("DocKey").value = -1
                                objDetail.FindField("Seq").value = 2150
                                objDetail.FindField("Description").AsString = "BILL DISCOUNT"
                                objDetail.FindField("Qty").AsFloat = 1
                                objDetail.FindField("ItemCode").AsString = "BILL DISCOUNT"
                                objDetail.FindField("UOM").AsString = "UNIT"
                                objDetail.FindField("TaxInclusive").value = 0
                                objDetail.FindField("UnitPrice").AsFloat = fAmountDiscount
                                objDetail.FindField("Disc").AsString = String.Empty
                                objDetail.FindField("TaxAmt").AsFloat = 0
                                ' Like the other extra lines in the credit note, the bill
                                ' discount is sign-flipped relative to the cash sale.
                                objDetail.FindField("Amount").AsFloat = fAmountDiscount
                                objDetail.FindField("Project").AsString = strAcLocationID
                                objDetail.FindField("Location").AsString = strAcLocationID
                                objDetail.Post
                            End If

                            'OTHER BALANCE
                            If fAmountOtherBalance <> 0 Then
                                objDetail.Append
                                objDetail.FindField("DtlKey").value = -1
                                objDetail.FindField("DocKey").value = -1
                                objDetail.FindField("Seq").value = 2200
                                objDetail.FindField("Description").AsString = "SALES VOUCHER EXCEED VALUE"
                                objDetail.FindField("Qty").AsFloat = 1
                                objDetail.FindField("ItemCode").AsString = "OTHER BALANCE"
                                objDetail.FindField("UOM").AsString = "UNIT"
                                objDetail.FindField("TaxInclusive").value = 0
                                objDetail.FindField("UnitPrice").AsFloat = fAmountOtherBalance
                                objDetail.FindField("Disc").AsString = String.Empty
                                objDetail.FindField("TaxAmt").AsFloat = 0
                                ' Other balance is negated only in Amount: an AmountOtherBalance
                                ' of -4.00 gives UnitPrice -4.00 and Amount 4.00.
                                objDetail.FindField("Amount").AsFloat = -fAmountOtherBalance
                                objDetail.FindField("Project").AsString = strAcLocationID
                                objDetail.FindField("Location").AsString = strAcLocationID
                                objDetail.Post
                            End If

                            ' As in the cash-sale branch, the credit note is saved before refunds
                            ' so that DoCreate_AR_CF can find it in its knock-off list.
                            objBizObjects.Save
                            objBizObjects.close

                            Dim iPaymentCount As Integer = 1
                            For Each drCSMPayment As DataRow In dtCSMPayment.Select("PaymentType <> 'CASH'", "ItemNo")
                                Dim fPaymentAmount As Decimal = Convert.ToDecimal(drCSMPayment("Amount"))
                                Dim strPaymentAccountNo As String = drCSMPayment("AccountPayment").ToString
                                Dim strPaymentAcPaymentCode As String = drCSMPayment("AcPaymentCode").ToString
                                ' Only negative payment amounts produce refunds, written with the
                                ' sign flipped: an Amount of -30.00 creates an AR_CF of 30.00.
                                ' Zero or positive amounts create nothing but still use up a
                                ' number.
                                If -fPaymentAmount > 0 Then
                                    DoCreate_AR_CF(strDocumentNo, iPaymentCount, strAcCustomerID, dDocumentDate, strPaymentAccountNo, -fPaymentAmount, strAcLocationID, strPaymentAcPaymentCode)
                                End If
                                iPaymentCount += 1
                            Next

                            Dim fAmountCash As Decimal = Convert.ToDecimal(drCashSales("AmountCash"))
                            Dim fAmountChange As Decimal = Convert.ToDecimal(drCashSales("AmountChange"))
                            ' Only a negative net cash creates a refund. AmountCash -20.00 and
                            ' AmountChange 0 give -20.00, which becomes a 20.00 cash refund under
                            ' the next payment number.
                            Dim fChangeToReturn As Decimal = fAmountCash - fAmountChange
                            If -fChangeToReturn > 0 Then
                                DoCreate_AR_CF(strDocumentNo, iPaymentCount, strAcCustomerID, dDocumentDate, strAccountNoSalesCashCollect, -fChangeToReturn, strAcLocationID, "CASH")
                            End If

                        End If
                    End If

                    ' Reached only if every accounting step above succeeded. It records the
                    ' document for this project and the SyncBy user through the stored procedure.
                    Using sqlcmd As New SqlClient.SqlCommand("pfSyncSQLAccAcSQLAccUploadCashSalesAddNewUpdateExists", sqlcon)
                        sqlcmd.CommandType = CommandType.StoredProcedure
                        sqlcmd.CommandTimeout = 600
                        With sqlcmd.Parameters
                            .AddWithValue("DocumentNo", strDocumentNo)
                            .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                            .AddWithValue("AcUserID", SyncBy)
                        End With
                        sqlcmd.ExecuteNonQuery()
                    End Using

                Catch ex As Exception
                    ' The failure is logged with the document number, a hint about the
                    ' UDF_PAY_METHOD custom field written by DoCreate_AR_PM and DoCreate_AR_CF,
                    ' and the exception text. Anything already saved in the accounting system
                    ' before the failure stays there.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(String.Format("Failed to upload document: {0}", drCashSales("DocumentNo").ToString))
                    SyncErrorLog.AppendLine("Has you forgotten to add a custom field in SQL Accounting called: UDF_PAY_METHOD?")
                    SyncErrorLog.AppendLine(ex.Message)

                    ' Removes the tracking row for this document and project so it is not left
                    ' marked as uploaded. If this command itself throws, the exception escapes to
                    ' the outer Catch and the remaining documents are not processed.
                    Using sqlcmd As New SqlClient.SqlCommand("DELETE AcSQLAccUploadCashSales WHERE DocumentNo = @DocumentNo AND AcSQLAccProjectMID = @AcSQLAccProjectMID", sqlcon)
                        sqlcmd.CommandType = CommandType.Text
                        sqlcmd.CommandTimeout = 600
                        With sqlcmd.Parameters
                            .AddWithValue("DocumentNo", drCashSales("DocumentNo").ToString)
                            .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                        End With
                        sqlcmd.ExecuteNonQuery()
                    End Using
                End Try
            Next
        Catch ex As Exception
            ' Reached when the connection cannot be opened or the cleanup in the inner Catch
            ' fails. Documents handled before that point keep their results.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            sqlcon.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every earlier upload of a document number, in both cash-sale and credit-note forms,
    ''' so DoSyncData can rebuild it from scratch. Payments are removed before the cash sale and
    ''' refunds before the credit note they knock off.
    ''' </summary>
    Private Sub DoDeleteTransactionByDocumentNo(ByVal strDocumentNo As String)

        '-----------------------------------------------------------------------------------
        ' Delete AR_PM
        '-----------------------------------------------------------------------------------

        DoDelete_AR_PM(strDocumentNo)

        '-----------------------------------------------------------------------------------
        ' Delete SL_CS
        '-----------------------------------------------------------------------------------

        DoDelete_SL_CS(strDocumentNo)

        '-----------------------------------------------------------------------------------
        ' Delete AR_CF
        '-----------------------------------------------------------------------------------

        DoDelete_AR_CF(strDocumentNo)

        '-----------------------------------------------------------------------------------
        ' Delete SL_CN
        '-----------------------------------------------------------------------------------

        DoDelete_SL_CN(strDocumentNo)

    End Sub

    ''' <summary>
    ''' Finds payments by the DocNo form DoCreate_AR_PM writes: the document number, two underscores
    ''' and a counter. Each match is then deleted through the business object by DocKey.
    ''' </summary>
    Private Sub DoDelete_AR_PM(ByVal strDocumentNo As String)
        Dim dt As DataTable = Nothing

        Dim strRETURNDocKey As String = String.Empty
        ' Backslash, underscore and percent are escaped for LIKE, and single quotes are doubled
        ' for the literal, so the number matches as typed. Backslashes are doubled first so the
        ' later escapes are not escaped again. For 'CS_01' the pattern is 'CS\_01\_\_%', matching
        ' 'CS_01__1' but not 'CSX01__1'.
        Dim strSQL As String = String.Format("SELECT DocKey FROM AR_PM WHERE DocNo Like '{0}\_\_%' ESCAPE '\' ORDER BY DocNo", strDocumentNo.Replace("\", "\\").Replace("_", "\_").Replace("%", "\%").Replace("'", "''"))
        dt = MySQLAccountingManager.DoQueryToDatatable(strSQL, strRETURNDocKey)
        For Each dRow As DataRow In dt.Rows
            Dim objBizObjects As Object = MyComServer.BizObjects.Find("AR_PM")
            ' Each DocKey is deleted by looking up the business object afresh, setting its DocKey
            ' parameter, then opening and deleting that record. An empty result means the loop
            ' does nothing.
            objBizObjects.Params.Find("DocKey").Value = dRow("DocKey").ToString
            objBizObjects.Open
            objBizObjects.Delete
            objBizObjects.Close
        Next
    End Sub

    ''' <summary>
    ''' Same pattern match as DoDelete_AR_PM, for the refund documents that DoCreate_AR_CF numbers
    ''' as DocumentNo__n.
    ''' </summary>
    Private Sub DoDelete_AR_CF(ByVal strDocumentNo As String)
        Dim dt As DataTable = Nothing

        Dim strRETURNDocKey As String = String.Empty
        Dim strSQL As String = String.Format("SELECT DocKey FROM AR_CF WHERE DocNo Like '{0}\_\_%' ESCAPE '\' ORDER BY DocNo", strDocumentNo.Replace("\", "\\").Replace("_", "\_").Replace("%", "\%").Replace("'", "''"))
        dt = MySQLAccountingManager.DoQueryToDatatable(strSQL, strRETURNDocKey)
        For Each dRow As DataRow In dt.Rows
            Dim objBizObjects As Object = MyComServer.BizObjects.Find("AR_CF")
            objBizObjects.Params.Find("DocKey").Value = dRow("DocKey").ToString
            objBizObjects.Open
            objBizObjects.Delete
            objBizObjects.Close
        Next
    End Sub

    ''' <summary>
    ''' Matches the cash sale by exact DocNo rather than by pattern. Every DocKey returned is
    ''' deleted, so duplicates with that number are all removed.
    ''' </summary>
    Private Sub DoDelete_SL_CS(ByVal strDocumentNo As String)
        Dim dt As DataTable = Nothing

        Dim strRETURNDocKey As String = String.Empty
        ' The query text is produced by SymeTra from the DocumentNo parameter set on the next
        ' line.
        Dim objScript As New SymeTra("SELECT DocKey FROM SL_CS WHERE DocNo = @DocumentNo#s")
        objScript.SetParameter("DocumentNo", strDocumentNo, True)
        dt = MySQLAccountingManager.DoQueryToDatatable(objScript.GenerateScript(False), strRETURNDocKey)
        For Each dRow As DataRow In dt.Rows
            Dim objBizObjects As Object = MyComServer.BizObjects.Find("SL_CS")
            objBizObjects.Params.Find("DocKey").Value = dRow("DocKey").ToString
            objBizObjects.Open
            objBizObjects.Delete
            objBizObjects.Close
        Next
    End Sub

    ''' <summary>
    ''' Exact-number counterpart of DoDelete_SL_CS for credit notes; every returned DocKey is
    ''' deleted.
    ''' </summary>
    Private Sub DoDelete_SL_CN(ByVal strDocumentNo As String)
        Dim dt As DataTable = Nothing

        Dim strRETURNDocKey As String = String.Empty
        Dim objScript As New SymeTra("SELECT DocKey FROM SL_CN WHERE DocNo = @DocumentNo#s")
        objScript.SetParameter("DocumentNo", strDocumentNo, True)
        dt = MySQLAccountingManager.DoQueryToDatatable(objScript.GenerateScript(False), strRETURNDocKey)
        For Each dRow As DataRow In dt.Rows
            Dim objBizObjects As Object = MyComServer.BizObjects.Find("SL_CN")
            objBizObjects.Params.Find("DocKey").Value = dRow("DocKey").ToString
            objBizObjects.Open
            objBizObjects.Delete
            objBizObjects.Close
        Next
    End Sub

    ''' <summary>
    ''' Creates one customer payment for the given amount and knocks it off against the sale with
    ''' the same document number. DoSyncData calls it once per positive non-cash payment and once
    ''' for net cash, each time with a distinct iPaymentCount.
    ''' </summary>
    Private Sub DoCreate_AR_PM(ByVal strDocumentNo As String, ByVal iPaymentCount As Integer, ByVal strAcCustomerID As String, ByVal dDocumentDate As Date, ByVal strAccountNo As String, ByVal fAmount As Decimal, ByVal strAcLocationID As String, ByVal strAcPaymentCode As String)
        Dim objBizObjects As Object = MyComServer.BizObjects.Find("AR_PM")
        Dim objMaster As Object = objBizObjects.DataSets.Find("MainDataSet")
        Dim objCDSKnockOff As Object = objBizObjects.DataSets.Find("cdsKnockOff")
        objBizObjects.[New]

        objMaster.FindField("DOCKEY").Value = -1
        ' DocNo is the sale number, two underscores and the counter, e.g. 'CS001__2'.
        ' DoDelete_AR_PM relies on exactly this form to find the payment again.
        objMaster.FindField("DocNo").AsString = String.Format("{0}__{1}", strDocumentNo, iPaymentCount.ToString)
        objMaster.FindField("CODE").AsString = strAcCustomerID
        objMaster.FindField("DocDate").Value = dDocumentDate
        objMaster.FindField("PostDate").Value = dDocumentDate
        objMaster.FindField("Description").AsString = String.Format("Payment for {0}", strDocumentNo)
        ' The account passed in is written as the payment method: AccountPayment from the company
        ' mapping, or the cash-collect account for cash.
        objMaster.FindField("PaymentMethod").AsString = strAccountNo
        objMaster.FindField("ChequeNumber").AsString = ""
        objMaster.FindField("BankCharge").AsFloat = 0
        objMaster.FindField("DocAmt").AsFloat = fAmount
        objMaster.FindField("Cancelled").AsString = "F"
        objMaster.FindField("Project").AsString = strAcLocationID
        objMaster.FindField("PaymentProject").AsString = strAcLocationID
        ' The failure message in DoSyncData names this custom field as a likely cause when a
        ' document cannot be uploaded.
        objMaster.FindField("UDF_PAY_METHOD").AsString = strAcPaymentCode

        ' The locate values are document type 'IV' and the sale number. The knock-off row is
        ' filled only when Locate finds that entry; otherwise the payment is saved without a
        ' knock-off.
        Dim arrLocateValues(2) As Object
        arrLocateValues(0) = "IV"
        arrLocateValues(1) = strDocumentNo
        If objCDSKnockOff.Locate("DocType;DocNo", arrLocateValues, False, False) Then
            objCDSKnockOff.Edit
            ' The knock-off amount is the whole payment amount, so each payment for a sale settles
            ' its own share against the same entry.
            objCDSKnockOff.FindField("KOAmt").AsFloat = fAmount
            objCDSKnockOff.FindField("KnockOff").AsString = "T"
            objCDSKnockOff.Post
        End If

        objBizObjects.Save
        objBizObjects.Close
    End Sub

    ''' <summary>
    ''' Refund counterpart of DoCreate_AR_PM, called with the already sign-flipped positive amount.
    ''' It differs only in using the refund business object and locating the knock-off entry with
    ''' document type 'CN'.
    ''' </summary>
    Private Sub DoCreate_AR_CF(ByVal strDocumentNo As String, ByVal iPaymentCount As Integer, ByVal strAcCustomerID As String, ByVal dDocumentDate As Date, ByVal strAccountNo As String, ByVal fAmount As Decimal, ByVal strAcLocationID As String, ByVal strAcPaymentCode As String)
        Dim objBizObjects As Object = MyComServer.BizObjects.Find("AR_CF")
        Dim objMaster As Object = objBizObjects.DataSets.Find("MainDataSet")
        Dim objCDSKnockOff As Object = objBizObjects.DataSets.Find("cdsKnockOff")
        objBizObjects.[New]

        objMaster.FindField("DOCKEY").Value = -1
        objMaster.FindField("DocNo").AsString = String.Format("{0}__{1}", strDocumentNo, iPaymentCount.ToString)
        objMaster.FindField("CODE").AsString = strAcCustomerID
        objMaster.FindField("DocDate").Value = dDocumentDate
        objMaster.FindField("PostDate").Value = dDocumentDate
        objMaster.FindField("Description").AsString = String.Format("Payment for {0}", strDocumentNo)
        objMaster.FindField("PaymentMethod").AsString = strAccountNo
        objMaster.FindField("ChequeNumber").AsString = ""
        objMaster.FindField("BankCharge").AsFloat = 0
        objMaster.FindField("DocAmt").AsFloat = fAmount
        objMaster.FindField("Cancelled").AsString = "F"
        objMaster.FindField("Project").AsString = strAcLocationID
        objMaster.FindField("PaymentProject").AsString = strAcLocationID
        objMaster.FindField("UDF_PAY_METHOD").AsString = strAcPaymentCode

        Dim arrLocateValues(2) As Object
        arrLocateValues(0) = "CN"
        arrLocateValues(1) = strDocumentNo
        If objCDSKnockOff.Locate("DocType;DocNo", arrLocateValues, False, False) Then
            objCDSKnockOff.Edit
            objCDSKnockOff.FindField("KOAmt").AsFloat = fAmount
            objCDSKnockOff.FindField("KnockOff").AsString = "T"
            objCDSKnockOff.Post
        End If

        objBizObjects.Save
        objBizObjects.Close

    End Sub
End Class

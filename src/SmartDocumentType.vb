''' <summary>
''' Shared lookups from a SystemDocumentType to its document code, display label and
''' duplicate-number check command. The three Select blocks are independent and none covers every
''' member. A new member returns an empty string from any lookup that has no case for it.
''' </summary>
Public Class SmartDocumentType
    ''' <summary>
    ''' These numeric values are not the document codes. For example, Stock_Matrix is 1 but its code
    ''' is "1150". Values run from 1 to 79 with no gaps, NONE is 0, and the next free value is 80.
    ''' </summary>
    Public Enum SystemDocumentType
        ''' <summary>
        ''' Stock kinds do not fill one contiguous range. They are 1 to 15 here and 67, 68 and 69
        ''' further down, so a range test such as value &lt;= 15 misses Stock_ID,
        ''' Stock_Location_Alert_Level_Updater and Stock_Transit_Requisition.
        ''' </summary>
        Stock_Matrix = 1
        Stock_Article = 2
        Stock_Opening = 3
        Stock_Take = 4
        Stock_Adjustment = 5
        Stock_Receive = 6
        Stock_Issue = 7
        Stock_WriteOff = 8
        Stock_Assembly = 9
        Stock_QuickAssembly = 10
        Stock_Transit = 11
        Stock_Transfer = 12
        Stock_Price_Updater = 13
        Stock_Alert_Level_Updater = 14
        Stock_Barcode = 15
        ''' <summary>
        ''' Supplier kinds are 16 to 31 plus 72, 78 and 79. All 19 have a code and a label, but only
        ''' 13 have a duplicate-check procedure.
        ''' </summary>
        Supplier_PurchaseOrderRequisition = 16
        Supplier_PurchasePlan = 17
        Supplier_QuotationRequest = 18
        Supplier_PurchaseOrder = 19
        Supplier_GoodsReceiveNote = 20
        Supplier_GoodsReturnNote = 21
        Supplier_CashPurchase = 22
        Supplier_Invoice = 23
        Supplier_QuickInvoice = 24
        Supplier_CreditNote = 25
        Supplier_DebitNote = 26
        Supplier_PaymentVoucher = 27
        Supplier_PostDatedCheque = 28
        Supplier_SelfBilled_Invoice = 29
        Supplier_Adjustment = 30
        Supplier_BadDebtRelief = 31
        ''' <summary>
        ''' Customer kinds are 32 to 46 plus 71. All 16 have a code and a label, while only 10 have
        ''' a duplicate check; Customer_Receipt is among those without one.
        ''' </summary>
        Customer_Quotation = 32
        Customer_SalesOrder = 33
        Customer_DeliveryOrder = 34
        Customer_DeliveryReturn = 35
        Customer_CashSales = 36
        Customer_Invoice = 37
        Customer_QuickInvoice = 38
        Customer_CreditNote = 39
        Customer_DebitNote = 40
        Customer_PackingList = 41
        Customer_Receipt = 42
        Customer_Adjustment = 43
        Customer_BadDebtRelief = 44
        Customer_PostDatedCheque = 45
        Customer_CustomerDeposit = 46
        ''' <summary>
        ''' The eight promotion kinds form the contiguous range 47 to 54. Each has a code from 4010
        ''' to 4080 and a label, and none has a duplicate check.
        ''' </summary>
        Promotion_Stock = 47
        Promotion_BuyAndFree = 48
        Promotion_MixAndMatch = 49
        Promotion_MemberGroup = 50
        Promotion_AddOn = 51
        Promotion_QuantityRangeDiscount = 52
        Promotion_CashRebate = 53
        Promotion_PurchaseWithPuchase = 54
        ''' <summary>
        ''' Account kinds are spread over 55, 56, 61 and 64, so they are not contiguous either. Only
        ''' the first three have duplicate checks; Account_iBankTransaction has a code and a label
        ''' but no check.
        ''' </summary>
        Account_JournalEntry = 55
        Account_BankReconciliation = 56
        GST_Filling_Transaction = 57
        GST_GiftRule = 58
        ''' <summary>
        ''' Member kinds are 59, 60 and 65. Member_PointOpening (65) has a code and a label but no
        ''' duplicate check.
        ''' </summary>
        Member_PointAdjustment = 59
        Member_PointRedemption = 60
        Account_UnrealizedGainAndLoss = 61
        ''' <summary>
        ''' The two SST filing kinds, 62 and 63, take codes 5510 and 5520. Their checks are named
        ''' with SLT and SVT rather than with the member names.
        ''' </summary>
        SST02_SalesTax_Filing_Transaction = 62
        SST02_ServiceTax_Filing_Transaction = 63
        Account_iBankTransaction = 64
        Member_PointOpening = 65
        POS_Management_Voucher_Adjustment = 66
        Stock_ID = 67
        Stock_Location_Alert_Level_Updater = 68
        Stock_Transit_Requisition = 69
        ''' <summary>
        ''' EInvoice_Consolidate_Invoice is the only member from 1 to 79 with no code.
        ''' GetSystemDocumentType has no case for it and returns an empty string, while
        ''' GetSystemDocumentName returns a label. It has no duplicate check either.
        ''' </summary>
        EInvoice_Consolidate_Invoice = 70
        Customer_RefundNote = 71
        Supplier_RefundNote = 72
        ''' <summary>
        ''' MR_Service_Schedule and MR_Service_Card take codes 9010 and 9020. Like the e-invoice and
        ''' WS kinds, they have no duplicate check.
        ''' </summary>
        MR_Service_Schedule = 73
        MR_Service_Card = 74
        EInvoice_GracePeriodConsolidateInvoice = 75
        EInvoice_GracePeriodConsolidateSelfBilledInvoice = 76
        WS_Cus_Service_Appointment = 77
        Supplier_PurchaseOrderApproval = 78
        ''' <summary>
        ''' Visual Basic gives no warning when a Select Case leaves out an enum member. After adding
        ''' a value, each of the three lookups has to be edited by hand to cover it.
        ''' </summary>
        Supplier_GoodsReturnAdvise = 79
        ''' <summary>
        ''' No lookup has a case for NONE, so all three return an empty string for it.
        ''' </summary>
        NONE = 0

    End Enum

    ''' <summary>
    ''' Returns the four-character code as a String because some codes are not numeric ("A010",
    ''' "B010"), so do not parse them as integers. Members without a case, NONE and any undefined
    ''' value cast to the enum all return an empty string. Test for empty before using the result.
    ''' </summary>
    Public Shared Function GetSystemDocumentType(enumType As SystemDocumentType) As String
        ' ou_val starts as String.Empty, and every branch, Case Else included, assigns it once, so
        ' the function never returns Nothing.
        Dim ou_val As String = String.Empty

        ' Each Case names one member and no member appears twice, so Case order has no effect on
        ' the result. Visual Basic runs only the first matching Case, with no fall-through. The
        ' blocks are grouped by prefix, not by enum value.
        Select Case enumType
            ' The leading character follows the member prefix: 1 stock, 2 customer, 3 supplier, 4
            ' promotion, 5 account (SST filing in 55xx), 6 GST, 7 member, 8 POS, 9 MR, A e-invoice
            ' grace period, B WS. Every code in this Select is distinct, and a new one must not
            ' reuse an existing code.
            Case SystemDocumentType.Stock_Matrix
                ou_val = "1150"

            Case SystemDocumentType.Stock_Article
                ou_val = "1080"

            Case SystemDocumentType.Stock_Opening
                ' Code order does not follow enum order. Stock_Opening (3) has the lowest stock
                ' code, "1010", while Stock_Matrix (1) has "1150".
                ou_val = "1010"

            Case SystemDocumentType.Stock_Take
                ou_val = "1020"

            Case SystemDocumentType.Stock_Adjustment
                ou_val = "1030"

            Case SystemDocumentType.Stock_Receive
                ' Every code is four characters wide, so ordinal comparison of the all-digit codes
                ' gives numeric order. For example, "1090" sorts before "1100" because its second
                ' character '0' is less than '1'.
                ou_val = "1090"

            Case SystemDocumentType.Stock_Issue
                ou_val = "1100"

            Case SystemDocumentType.Stock_WriteOff
                ou_val = "1110"

            Case SystemDocumentType.Stock_Assembly
                ou_val = "1060"

            Case SystemDocumentType.Stock_QuickAssembly
                ' "1062" sits just after assembly "1060" instead of on the next step of ten.
                ou_val = "1062"

            Case SystemDocumentType.Stock_Transit
                ' Stock_Transit takes "1040" and Stock_Transfer "1050". Stock_Transit_Requisition,
                ' 69 in the enum, takes "1180" at the end of the stock range rather than next to
                ' transit.
                ou_val = "1040"

            Case SystemDocumentType.Stock_Transfer
                ou_val = "1050"

            Case SystemDocumentType.Stock_Price_Updater
                ou_val = "1120"

            Case SystemDocumentType.Stock_Alert_Level_Updater
                ou_val = "1130"

            Case SystemDocumentType.Stock_Barcode
                ou_val = "1140"

            ' Stock_ID and Stock_Barcode both have codes and labels, but neither has a
            ' duplicate-check procedure.
            Case SystemDocumentType.Stock_ID
                ou_val = "1160"

            Case SystemDocumentType.Stock_Location_Alert_Level_Updater
                ou_val = "1170"

            Case SystemDocumentType.Stock_Transit_Requisition
                ou_val = "1180"

            Case SystemDocumentType.Supplier_PurchaseOrderRequisition
                ou_val = "3010"

            Case SystemDocumentType.Supplier_PurchasePlan
                ' Supplier_PurchasePlan uses the half-step "3015", between requisition "3010" and
                ' quotation request "3020", the same pattern as "3025" and "3045".
                ou_val = "3015"

            Case SystemDocumentType.Supplier_QuotationRequest
                ou_val = "3020"

            Case SystemDocumentType.Supplier_PurchaseOrderApproval
                ' "3025" falls between quotation request "3020" and purchase order "3030",
                ' although this member is 78 in the enum.
                ou_val = "3025"

            Case SystemDocumentType.Supplier_PurchaseOrder
                ou_val = "3030"

            Case SystemDocumentType.Supplier_GoodsReceiveNote
                ou_val = "3040"

            Case SystemDocumentType.Supplier_GoodsReturnNote
                ou_val = "3050"

            Case SystemDocumentType.Supplier_GoodsReturnAdvise
                ' Codes sit numerically beside related kinds, not in enum order.
                ' Supplier_GoodsReturnAdvise is 79 in the enum but has code "3045", between goods
                ' receive "3040" and goods return "3050". Sorting by code therefore gives a
                ' different order from sorting by enum value.
                ou_val = "3045"

            Case SystemDocumentType.Supplier_CashPurchase
                ' Supplier_CashPurchase is another half-step, "3055", between goods return "3050"
                ' and supplier invoice "3060".
                ou_val = "3055"

            Case SystemDocumentType.Supplier_Invoice
                ou_val = "3060"

            Case SystemDocumentType.Supplier_CreditNote
                ou_val = "3070"

            Case SystemDocumentType.Supplier_PaymentVoucher
                ou_val = "3080"

            Case SystemDocumentType.Supplier_DebitNote
                ' Supplier and customer codes cannot be paired by swapping the leading digit.
                ' Credit notes line up as "3070" and "2070", but the supplier debit note is "3090"
                ' while the customer debit note is "2100".
                ou_val = "3090"

            Case SystemDocumentType.Supplier_SelfBilled_Invoice
                ou_val = "3100"

            Case SystemDocumentType.Supplier_QuickInvoice
                ' Supplier_QuickInvoice is "3110" while Supplier_Invoice is "3060". Quick variants
                ' are not placed beside their base kind, unlike Stock_QuickAssembly at "1062".
                ou_val = "3110"

            Case SystemDocumentType.Supplier_Adjustment
                ou_val = "3120"

            Case SystemDocumentType.Supplier_BadDebtRelief
                ou_val = "3130"

            Case SystemDocumentType.Supplier_PostDatedCheque
                ou_val = "3140"

            Case SystemDocumentType.Supplier_RefundNote
                ' No supplier code here uses "3150". The supplier refund note takes "3160",
                ' matching the customer refund note's "2160".
                ou_val = "3160"

            Case SystemDocumentType.Customer_Quotation
                ' Customer codes run from 2010 to 2160 in steps of ten, with no half-steps and no
                ' gaps across the 16 customer cases.
                ou_val = "2010"

            Case SystemDocumentType.Customer_SalesOrder
                ou_val = "2020"

            Case SystemDocumentType.Customer_DeliveryOrder
                ou_val = "2030"

            Case SystemDocumentType.Customer_DeliveryReturn
                ou_val = "2040"

            Case SystemDocumentType.Customer_CashSales
                ou_val = "2050"

            Case SystemDocumentType.Customer_Invoice
                ou_val = "2060"

            Case SystemDocumentType.Customer_CreditNote
                ou_val = "2070"

            Case SystemDocumentType.Customer_PackingList
                ou_val = "2080"

            Case SystemDocumentType.Customer_Receipt
                ' Customer_Receipt has code "2090", but the duplicate-check lookup has no case for
                ' it. Only the post-dated cheque receipt has a check.
                ou_val = "2090"

            Case SystemDocumentType.Customer_DebitNote
                ou_val = "2100"

            Case SystemDocumentType.Customer_QuickInvoice
                ou_val = "2110"

            Case SystemDocumentType.Customer_Adjustment
                ou_val = "2120"

            Case SystemDocumentType.Customer_BadDebtRelief
                ou_val = "2130"

            Case SystemDocumentType.Customer_PostDatedCheque
                ou_val = "2140"

            Case SystemDocumentType.Customer_CustomerDeposit
                ou_val = "2150"

            Case SystemDocumentType.Customer_RefundNote
                ou_val = "2160"

            Case SystemDocumentType.Account_JournalEntry
                ' Account codes run from 5010 to 5040 in the same order as their enum values: 55,
                ' 56, 61, 64.
                ou_val = "5010"

            Case SystemDocumentType.Account_BankReconciliation
                ou_val = "5020"

            Case SystemDocumentType.Account_UnrealizedGainAndLoss
                ou_val = "5030"

            Case SystemDocumentType.Account_iBankTransaction
                ou_val = "5040"

            Case SystemDocumentType.SST02_SalesTax_Filing_Transaction
                ' A test on the leading character alone groups SST filing with the account kinds,
                ' because "5510" and "5520" also start with 5. Only the second digit separates
                ' them.
                ou_val = "5510"

            Case SystemDocumentType.SST02_ServiceTax_Filing_Transaction
                ou_val = "5520"

            Case SystemDocumentType.GST_Filling_Transaction
                ' GST kinds use 6010 and 6020, and member kinds use 7010 to 7030. Within each
                ' group the codes follow enum order.
                ou_val = "6010"

            Case SystemDocumentType.GST_GiftRule
                ou_val = "6020"

            Case SystemDocumentType.Member_PointAdjustment
                ou_val = "7010"

            Case SystemDocumentType.Member_PointRedemption
                ou_val = "7020"

            Case SystemDocumentType.Member_PointOpening
                ou_val = "7030"

            Case SystemDocumentType.Promotion_Stock
                ' Promotion codes do not follow enum order. Promotion_BuyAndFree (48) is "4060"
                ' and Promotion_MixAndMatch (49) is "4020", so a code cannot be computed from the
                ' enum value.
                ou_val = "4010"

            Case SystemDocumentType.Promotion_MixAndMatch
                ou_val = "4020"

            Case SystemDocumentType.Promotion_CashRebate
                ou_val = "4030"

            Case SystemDocumentType.Promotion_MemberGroup
                ou_val = "4040"

            Case SystemDocumentType.Promotion_QuantityRangeDiscount
                ou_val = "4050"

            Case SystemDocumentType.Promotion_BuyAndFree
                ou_val = "4060"

            Case SystemDocumentType.Promotion_AddOn
                ou_val = "4070"

            Case SystemDocumentType.Promotion_PurchaseWithPuchase
                ou_val = "4080"

            Case SystemDocumentType.POS_Management_Voucher_Adjustment
                ' POS_Management_Voucher_Adjustment is the only member whose code starts with 8.
                ou_val = "8010"

            Case SystemDocumentType.MR_Service_Schedule
                ou_val = "9010"

            Case SystemDocumentType.MR_Service_Card
                ou_val = "9020"

            Case SystemDocumentType.EInvoice_GracePeriodConsolidateInvoice
                ' Under ordinal comparison, letter-prefixed codes sort after every numeric one, so
                ' "A010" comes after "9020".
                ou_val = "A010"

            Case SystemDocumentType.EInvoice_GracePeriodConsolidateSelfBilledInvoice
                ou_val = "A020"

            Case SystemDocumentType.WS_Cus_Service_Appointment
                ' WS_Cus_Service_Appointment is the only kind under B. Like the two A kinds, it
                ' has a label but no duplicate check.
                ou_val = "B010"

            ' Undefined values, such as CType(999, SystemDocumentType), also land here because the
            ' enum value is not validated.
            Case Else
                ou_val = ""
        End Select

        ' Callers receive either one of the four-character strings above or an empty string. No
        ' value raises an exception here.
        Return ou_val
    End Function

    ''' <summary>
    ''' Returns the display label for a document kind. This Select covers a different set of members
    ''' than GetSystemDocumentType, so a kind can have a label but an empty code, or the reverse.
    ''' Check each result on its own. NONE and unmatched values give an empty string.
    ''' </summary>
    Public Shared Function GetSystemDocumentName(enumType As SystemDocumentType) As String
        ' This follows the same pattern as the code lookup: start empty, assign once in the
        ' matching branch, then return. Nothing here calls or depends on GetSystemDocumentType.
        Dim ou_val As String = String.Empty

        Select Case enumType
            Case SystemDocumentType.Stock_Matrix
                ou_val = "Stock Matrix"

            Case SystemDocumentType.Stock_Opening
                ou_val = "Stock Opening"

            Case SystemDocumentType.Stock_Take
                ou_val = "Stock Take"

            Case SystemDocumentType.Stock_Adjustment
                ou_val = "Stock Adjustment"

            Case SystemDocumentType.Stock_Receive
                ou_val = "Stock Receive"

            Case SystemDocumentType.Stock_Issue
                ou_val = "Stock Issue"

            Case SystemDocumentType.Stock_WriteOff
                ' Labels cannot be built from member names by replacing underscores.
                ' Stock_WriteOff gives "Stock Write Off" with an extra space, and
                ' Supplier_PaymentVoucher gives "Payment Voucher" with no supplier word.
                ou_val = "Stock Write Off"

            Case SystemDocumentType.Stock_Assembly
                ou_val = "Stock Assembly"

            Case SystemDocumentType.Stock_QuickAssembly
                ou_val = "Stock Quick Assembly"

            Case SystemDocumentType.Stock_Transit_Requisition
                ' Here Stock_Transit_Requisition sits before Stock_Transit, a different order from
                ' the code lookup. With one Case per member, that order has no effect.
                ou_val = "Stock Transit Requisition"

            Case SystemDocumentType.Stock_Transit
                ou_val = "Stock Transit"

            Case SystemDocumentType.Stock_Transfer
                ou_val = "Stock Transfer"

            Case SystemDocumentType.Stock_Price_Updater
                ou_val = "Stock Price Updater"

            Case SystemDocumentType.Stock_Alert_Level_Updater
                ou_val = "Stock Alert Level Updater"

            Case SystemDocumentType.Stock_Location_Alert_Level_Updater
                ou_val = "Stock Location Alert Level Updater"

            Case SystemDocumentType.Stock_Barcode
                ou_val = "Stock Barcode"

            Case SystemDocumentType.Stock_ID
                ou_val = "Stock ID"

            Case SystemDocumentType.Supplier_PurchaseOrderRequisition
                ou_val = "Purchase Order Requisition"

            Case SystemDocumentType.Supplier_PurchasePlan
                ou_val = "Purchase Plan"

            Case SystemDocumentType.Supplier_QuotationRequest
                ' This is the supplier-side label. The customer quotation is labelled just
                ' "Quotation".
                ou_val = "Request Quotation"

            Case SystemDocumentType.Supplier_PurchaseOrderApproval
                ou_val = "Purchase Order Approval"

            Case SystemDocumentType.Supplier_PurchaseOrder
                ou_val = "Purchase Order"

            Case SystemDocumentType.Supplier_GoodsReceiveNote
                ou_val = "Goods Receive Note"

            Case SystemDocumentType.Supplier_GoodsReturnNote
                ou_val = "Goods Return Note"

            Case SystemDocumentType.Supplier_GoodsReturnAdvise
                ou_val = "Goods Return Advise"

            Case SystemDocumentType.Supplier_CashPurchase
                ' Some labels carry a side word and some do not. "Cash Purchase", "Purchase Order"
                ' and "Goods Receive Note" name no side, while "Supplier Invoice" and "Customer
                ' Invoice" do, so a label alone does not always show whether a kind is supplier or
                ' customer.
                ou_val = "Cash Purchase"

            Case SystemDocumentType.Supplier_Invoice
                ou_val = "Supplier Invoice"

            Case SystemDocumentType.Supplier_QuickInvoice
                ou_val = "Supplier Quick Invoice"

            Case SystemDocumentType.Supplier_CreditNote
                ou_val = "Supplier Credit Note"

            Case SystemDocumentType.Supplier_DebitNote
                ou_val = "Supplier Debit Note"

            Case SystemDocumentType.Supplier_RefundNote
                ou_val = "Supplier Refund Note"

            Case SystemDocumentType.Supplier_PaymentVoucher
                ou_val = "Payment Voucher"

            Case SystemDocumentType.Supplier_SelfBilled_Invoice
                ou_val = "Supplier Self-Billed Invoice"

            Case SystemDocumentType.Supplier_Adjustment
                ou_val = "Supplier Adjustment"

            Case SystemDocumentType.Supplier_BadDebtRelief
                ' The supplier and customer bad-debt relief labels differ only in their "Sup" and
                ' "Cus" prefixes.
                ou_val = "Sup Bad Debt Relief"

            Case SystemDocumentType.Supplier_PostDatedCheque
                ou_val = "Supplier Post Dated Cheque"

            Case SystemDocumentType.Customer_Quotation
                ou_val = "Quotation"

            Case SystemDocumentType.Customer_SalesOrder
                ou_val = "Sales Order"

            Case SystemDocumentType.Customer_DeliveryOrder
                ou_val = "Delivery Order"

            Case SystemDocumentType.Customer_DeliveryReturn
                ou_val = "Delivery Return"

            Case SystemDocumentType.Customer_CashSales
                ou_val = "Cash Sales"

            Case SystemDocumentType.Customer_Invoice
                ou_val = "Customer Invoice"

            Case SystemDocumentType.Customer_QuickInvoice
                ou_val = "Customer Quick Invoice"

            Case SystemDocumentType.Customer_CreditNote
                ou_val = "Customer Credit Note"

            Case SystemDocumentType.Customer_DebitNote
                ou_val = "Customer Debit Note"

            Case SystemDocumentType.Customer_RefundNote
                ou_val = "Customer Refund Note"

            Case SystemDocumentType.Customer_PackingList
                ou_val = "Packing List"

            Case SystemDocumentType.Customer_Receipt
                ou_val = "Customer Receipt"

            Case SystemDocumentType.Customer_Adjustment
                ou_val = "Customer Adjustment"

            Case SystemDocumentType.Customer_BadDebtRelief
                ou_val = "Cus Bad Debt Relief"

            Case SystemDocumentType.Customer_PostDatedCheque
                ' The customer post-dated cheque label puts the side in brackets, "Post Dated
                ' Cheque (Receipt)", while the supplier one is "Supplier Post Dated Cheque".
                ou_val = "Post Dated Cheque (Receipt)"

            Case SystemDocumentType.Customer_CustomerDeposit
                ou_val = "Customer Deposit"

            Case SystemDocumentType.Account_JournalEntry
                ou_val = "Journal Entry"

            Case SystemDocumentType.Account_BankReconciliation
                ou_val = "Bank Reconciliation"

            Case SystemDocumentType.Account_UnrealizedGainAndLoss
                ou_val = "Unrealized Gain And Loss"

            Case SystemDocumentType.Account_iBankTransaction
                ou_val = "iBank Transaction"

            Case SystemDocumentType.SST02_SalesTax_Filing_Transaction
                ou_val = "SST Sales Tax Filling Transaction"

            Case SystemDocumentType.SST02_ServiceTax_Filing_Transaction
                ou_val = "SST Service Tax Filling Transaction"

            Case SystemDocumentType.GST_Filling_Transaction
                ou_val = "GST Filling Transaction"

            Case SystemDocumentType.GST_GiftRule
                ou_val = "GST Gift Rule"

            Case SystemDocumentType.Member_PointAdjustment
                ou_val = "Member Point Adjustment"

            Case SystemDocumentType.Member_PointRedemption
                ou_val = "Member Point Redemption"

            Case SystemDocumentType.Member_PointOpening
                ou_val = "Member Point Opening"

            Case SystemDocumentType.Promotion_Stock
                ou_val = "Stock Promotion"

            Case SystemDocumentType.Promotion_MixAndMatch
                ou_val = "Mix And Match Promotion"

            Case SystemDocumentType.Promotion_CashRebate
                ou_val = "Cash Rebate Promotion"

            Case SystemDocumentType.Promotion_MemberGroup
                ou_val = "Member Group Promotion"

            Case SystemDocumentType.Promotion_QuantityRangeDiscount
                ' The label reorders the member name and drops "Discount", so
                ' Promotion_QuantityRangeDiscount becomes "Range Quantity Promotion".
                ou_val = "Range Quantity Promotion"

            Case SystemDocumentType.Promotion_BuyAndFree
                ou_val = "Buy And Free Promotion"

            Case SystemDocumentType.Promotion_AddOn
                ou_val = "Add On Promotion"

            Case SystemDocumentType.Promotion_PurchaseWithPuchase
                ou_val = "Purchase With Purchase Promotion"

            Case SystemDocumentType.POS_Management_Voucher_Adjustment
                ' The POS prefix is dropped, so the label is just "Voucher Adjustment".
                ou_val = "Voucher Adjustment"

            Case SystemDocumentType.EInvoice_Consolidate_Invoice
                ou_val = "E-Invoice Consolidate Invoice"

            Case SystemDocumentType.MR_Service_Schedule
                ou_val = "Service Schedule"

            Case SystemDocumentType.MR_Service_Card
                ou_val = "Service Card"

            Case SystemDocumentType.EInvoice_GracePeriodConsolidateInvoice
                ' The two grace-period labels are short forms that differ only by the letters
                ' "SB". They are returned as written and are not expanded anywhere in this class.
                ou_val = "E-Invoice GPCI"

            Case SystemDocumentType.EInvoice_GracePeriodConsolidateSelfBilledInvoice
                ou_val = "E-Invoice GPCSBI"

            Case SystemDocumentType.WS_Cus_Service_Appointment
                ou_val = "Customer Service Appointment"

            Case Else
                ' Stock_Article is the only defined member from 1 to 79 that reaches this branch,
                ' so it gets an empty label even though it has code "1080" and a duplicate check.
                ' NONE and undefined values land here too.
                ou_val = ""
        End Select

        ' The label is returned as written, so any caller comparing against it must match the
        ' exact spacing and capitalisation above.
        Return ou_val
    End Function

    ''' <summary>
    ''' Returns T-SQL command text, not a bare procedure name. Each value begins with "exec ", so it
    ''' cannot be used as the name in a stored-procedure command, and any parameters have to follow
    ''' the procedure name. An empty result means no check is mapped for that kind, and callers must
    ''' test for it before executing.
    ''' </summary>
    Public Shared Function GetSystemDocumentNumberDuplicateCheckProcedure(enumType As SystemDocumentType) As String
        ' This lookup covers the fewest members of the three: 48 of the 79 defined kinds have a
        ' Case below.
        Dim ou_val As String = String.Empty

        Select Case enumType
            Case SystemDocumentType.Stock_Matrix
                ' Both matrix kinds use the pfAcStockMatrix prefix. Stock_Matrix maps to the name
                ' ending MDuplicateCheck, and Stock_Article to the one ending
                ' ArticleDuplicateCheck.
                ou_val = "exec pfAcStockMatrixMDuplicateCheck"

            Case SystemDocumentType.Stock_Article
                ' This name, like the customer bad-debt relief check, has no "M" before
                ' DuplicateCheck. It is returned exactly as written.
                ou_val = "exec pfAcStockMatrixArticleDuplicateCheck"

            Case SystemDocumentType.Stock_Opening
                ou_val = "exec pfAcStockOpeningMDuplicateCheck"

            Case SystemDocumentType.Stock_Take
                ou_val = "exec pfAcStockTakeMDuplicateCheck"

            Case SystemDocumentType.Stock_Adjustment
                ou_val = "exec pfAcStockAdjustmentMDuplicateCheck"

            Case SystemDocumentType.Stock_Receive
                ou_val = "exec pfAcStockReceiveMDuplicateCheck"

            Case SystemDocumentType.Stock_Issue
                ou_val = "exec pfAcStockIssueMDuplicateCheck"

            Case SystemDocumentType.Stock_WriteOff
                ou_val = "exec pfAcStockWriteOffMDuplicateCheck"

            Case SystemDocumentType.Stock_Assembly
                ou_val = "exec pfAcStockAssemblyMDuplicateCheck"

            Case SystemDocumentType.Stock_QuickAssembly
                ou_val = "exec pfAcStockQuickAssemblyMDuplicateCheck"

            Case SystemDocumentType.Stock_Transit
                ou_val = "exec pfAcStockTransitMDuplicateCheck"

            Case SystemDocumentType.Stock_Transfer
                ou_val = "exec pfAcStockTransferMDuplicateCheck"

            Case SystemDocumentType.Stock_Price_Updater
                ou_val = "exec pfAcStockPriceUpdaterMDuplicateCheck"

            Case SystemDocumentType.Stock_Alert_Level_Updater
                ou_val = "exec pfAcStockAlertMDuplicateCheck"

            Case SystemDocumentType.Stock_Location_Alert_Level_Updater
                ou_val = "exec pfAcStockLocationAlertMDuplicateCheck"

            Case SystemDocumentType.Supplier_PurchaseOrderRequisition
                ' Both Requisition and Request are shortened to "Req" in procedure names, as in
                ' pfAcSupPurchaseOrderReqMDuplicateCheck and pfAcSupQuotationReqMDuplicateCheck.
                ou_val = "exec pfAcSupPurchaseOrderReqMDuplicateCheck"

            Case SystemDocumentType.Supplier_PurchasePlan
                ou_val = "exec pfAcSupPurchasePlanMDuplicateCheck"

            Case SystemDocumentType.Supplier_QuotationRequest
                ou_val = "exec pfAcSupQuotationReqMDuplicateCheck"

            Case SystemDocumentType.Supplier_PurchaseOrderApproval
                ' Here "Approval" comes before "Sup", unlike the other supplier procedure names.
                ou_val = "exec pfAcApprovalSupPurchaseOrderMDuplicateCheck"

            Case SystemDocumentType.Supplier_PurchaseOrder
                ' The plain purchase order and the approval kind map to two different procedures,
                ' so each kind runs its own check.
                ou_val = "exec pfAcSupPurchaseOrderMDuplicateCheck"

            Case SystemDocumentType.Supplier_GoodsReceiveNote
                ou_val = "exec pfAcSupGoodsReceiveNoteMDuplicateCheck"

            Case SystemDocumentType.Supplier_GoodsReturnNote
                ou_val = "exec pfAcSupGoodsReturnNoteMDuplicateCheck"

            Case SystemDocumentType.Supplier_GoodsReturnAdvise
                ou_val = "exec pfAcSupGoodsReturnAdviseMDuplicateCheck"

            Case SystemDocumentType.Supplier_CashPurchase
                ou_val = "exec pfAcSupCashPurchaseMDuplicateCheck"

            Case SystemDocumentType.Supplier_Invoice
                ou_val = "exec pfAcSupInvoiceMDuplicateCheck"

            Case SystemDocumentType.Supplier_CreditNote
                ou_val = "exec pfAcSupCreditNoteMDuplicateCheck"

            Case SystemDocumentType.Supplier_PaymentVoucher
                ' The payment voucher and the supplier post-dated cheque share the pfAcSupPayment
                ' stem. The cheque adds "PDC", giving pfAcSupPaymentPDCMDuplicateCheck.
                ou_val = "exec pfAcSupPaymentMDuplicateCheck"

            Case SystemDocumentType.Supplier_PostDatedCheque
                ou_val = "exec pfAcSupPaymentPDCMDuplicateCheck"

            ' Customer checks use "Cus" where supplier checks use "Sup". Customer_CashSales is the
            ' exception, handled below.
            Case SystemDocumentType.Customer_Quotation
                ou_val = "exec pfAcCusQuotationMDuplicateCheck"

            Case SystemDocumentType.Customer_SalesOrder
                ou_val = "exec pfAcCusSalesOrderMDuplicateCheck"

            Case SystemDocumentType.Customer_DeliveryOrder
                ou_val = "exec pfAcCusDeliveryOrderMDuplicateCheck"

            Case SystemDocumentType.Customer_DeliveryReturn
                ou_val = "exec pfAcCusDeliveryReturnMDuplicateCheck"

            Case SystemDocumentType.Customer_CashSales
                ' Procedure names cannot be built from the member names. Customer_CashSales maps
                ' to pfAcCSMDuplicateCheck, and Stock_Alert_Level_Updater maps to
                ' pfAcStockAlertMDuplicateCheck. Each string has to match the database object
                ' exactly.
                ou_val = "exec pfAcCSMDuplicateCheck"

            Case SystemDocumentType.Customer_Invoice
                ou_val = "exec pfAcCusInvoiceMDuplicateCheck"

            Case SystemDocumentType.Customer_CreditNote
                ou_val = "exec pfAcCusCreditNoteMDuplicateCheck"

            Case SystemDocumentType.Customer_PackingList
                ou_val = "exec pfAcCusPackingListMDuplicateCheck"

            Case SystemDocumentType.Customer_BadDebtRelief
                ' This name has no "M" before DuplicateCheck, unlike the others. It is kept
                ' exactly as written because it must match the database object.
                ou_val = "exec pfAcCusBadDebtReliefDuplicateCheck"

            Case SystemDocumentType.Customer_PostDatedCheque
                ' The customer post-dated cheque check is named after receipts,
                ' pfAcCusReceiptPDCMDuplicateCheck, although Customer_Receipt itself has no Case
                ' and gets an empty string.
                ou_val = "exec pfAcCusReceiptPDCMDuplicateCheck"

            Case SystemDocumentType.Account_JournalEntry
                ou_val = "exec pfAcJournalEntryMDuplicateCheck"

            Case SystemDocumentType.Account_BankReconciliation
                ' Some procedure names shorten or reword the kind. BankReconciliation becomes
                ' BankRecon here, and UnrealizedGainAndLoss becomes CurrencyUnrealizedGainLoss
                ' below.
                ou_val = "exec pfAcBankReconMDuplicateCheck"

            Case SystemDocumentType.Account_UnrealizedGainAndLoss
                ou_val = "exec pfAcCurrencyUnrealizedGainLossMDuplicateCheck"

            Case SystemDocumentType.GST_Filling_Transaction
                ou_val = "exec pfAcGSTFillingMDuplicateCheck"

            Case SystemDocumentType.SST02_SalesTax_Filing_Transaction
                ' The two SST checks use SLT and SVT where the members say SalesTax and
                ' ServiceTax.
                ou_val = "exec pfAcSLTFillingMDuplicateCheck"

            Case SystemDocumentType.SST02_ServiceTax_Filing_Transaction
                ou_val = "exec pfAcSVTFillingMDuplicateCheck"

            Case SystemDocumentType.GST_GiftRule
                ou_val = "exec pfAcGSTGiftRuleMDuplicateCheck"

            Case SystemDocumentType.Member_PointAdjustment
                ' Member_PointOpening has no Case here, so only two of the three member kinds have
                ' checks.
                ou_val = "exec pfAcMemberPointAdjustmentMDuplicateCheck"

            Case SystemDocumentType.Member_PointRedemption
                ou_val = "exec pfAcMemberPointRedemptionMDuplicateCheck"

            Case SystemDocumentType.POS_Management_Voucher_Adjustment
                ou_val = "exec pfAcVoucherAdjustmentMDuplicateCheck"

            ' This also covers kinds that have a code and a label but no check procedure.
            Case Else
                ' As written, 31 of the 79 defined members reach this branch. They include every
                ' promotion, MR, e-invoice and WS kind, and also Supplier_BadDebtRelief, whose
                ' customer counterpart does have a check.
                ou_val = ""
        End Select

        ' The returned text has no trailing space, so a caller that appends parameters must supply
        ' the separator itself.
        Return ou_val
    End Function

End Class
